' The control styles (SplitButton, CustomRadioButton, SplitButtonWithPopupList) and the colour picker's
' context-menu style live in Themes/Generic.xaml of this assembly.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
