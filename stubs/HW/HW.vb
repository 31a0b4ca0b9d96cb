' Plain stand-in for the branding assembly HW, which the program loads by name (Assembly.Load("HW")) to show its
' splash screen when the settings flag a special organisation. The real assembly is not part of these sources; this one
' holds only a blank SplashScreen.png as a WPF resource (HW.g.resources) and no code.
