Imports System.IO
Imports System.Windows
Imports Evdenex.Board
Imports Evdenex.Ex.Extensions
Imports Evdenex.Resources
Imports Newtonsoft.Json.Linq

''' <summary>
''' Routes a command payload by its Target and then by its Action, comparing each with fixed
''' strings, and pulls any arguments from the payload's JSON Data. Handled actions insert a resource
''' onto the board, clear the page, start or stop a helper executable in the application folder, or
''' show the board window. A target or action that matches nothing falls through to a True result;
''' only an exception gives False.
''' </summary>
Public NotInheritable Class CommandDispatcher
    ''' <summary>
    ''' 主要执行板子上的功能模块
    ''' </summary>
    Public Shared Function HandleBoardCommand(package As CommandPayload) As Boolean
        ' Every branch runs inside this Try. A missing required key (GetValue gives Nothing and
        ' reading its value then throws) or any failing UI call ends as False instead of
        ' propagating.
        Try
            Select Case package.Target
                Case StringDecoder.GetString(-2143486023)
                    Select Case package.Action
                        Case StringDecoder.GetString(-2143486103)
                            Dim data = package.Data
                            ' The resource path and the new-page flag are required; the size and
                            ' position that follow are optional.
                            Dim webpage As String = data.GetValue(StringDecoder.GetString(-2143486086)).Value(Of String)()
                            Dim isNewPage = data.GetValue(StringDecoder.GetString(-2143486207)).Value(Of Boolean)()

                            Dim posOrg As System.Nullable(Of Point) = Nothing
                            Dim sizeOrg As System.Nullable(Of Size) = Nothing

                            Dim temp As JToken = Nothing
                            ' When the size or position object is absent, the matching Nullable
                            ' stays Nothing and is passed to Insert that way; temp is reused for
                            ' both lookups.
                            If data.TryGetValue(StringDecoder.GetString(-2143486189), temp) Then
                                Dim sWidth = temp.Value(Of Double)(StringDecoder.GetString(-2143486178))
                                Dim sHeight = temp.Value(Of Double)(StringDecoder.GetString(-2143486170))

                                sizeOrg = New Size(sWidth, sHeight)
                            End If

                            If data.TryGetValue(StringDecoder.GetString(-2143486162), temp) Then
                                Dim pX = temp.Value(Of Double)(StringDecoder.GetString(-2143486151))
                                Dim pY = temp.Value(Of Double)(StringDecoder.GetString(-2143487807))

                                posOrg = New Point(pX, pY)
                            End If

                            ' A resource whose kind is not recognized is dropped without inserting
                            ' anything, yet the method still reports True.
                            Dim webType As ResourceType = UiHelpers.GetFileKind(webpage)
                            If webType = ResourceType.Unkonwn Then
                                Return True
                            End If

                            ' Leaves annotation mode before the board is changed; the same step
                            ' guards ShowBoard further down.
                            If MainController2.GetInstance().GetMode() = DisplayMode.Annotation Then
                                MainController2.GetInstance().GetStrokeWindow().RaiseAction(ToolbarWindow2.ToolbarAction.Exit)
                            End If
                            ' The page is added before Insert runs, so when the flag is set the
                            ' new page exists by the time the resource goes in.
                            If isNewPage Then
                                MainViewModel.Current.PageAddCommand.Execute(Nothing)
                            End If
                            MainViewModel.Current.Insert(webpage, posOrg, sizeOrg, webType)
                    End Select

                Case StringDecoder.GetString(-2143486139)
                    Select Case package.Action
                        Case StringDecoder.GetString(-2143487799)
                            ActionRunner.GetInstance().Execute(EnumCommandString.ClearPage)
                    End Select

                Case StringDecoder.GetString(-2143486128)
                    Select Case package.Action
                        Case StringDecoder.GetString(-2143487787) '打开执行程序
                            Dim programName = package.Data.GetValue(StringDecoder.GetString(-2143487764)).Value(Of String)()
                            Dim pFile = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143487751))
                            ' Nothing is started unless the name is present, contains no invalid
                            ' path characters, and the launcher file exists.
                            If programName IsNot Nothing AndAlso programName.IndexOfAny(System.IO.Path.GetInvalidPathChars()) < 0 AndAlso System.IO.File.Exists(pFile) Then
                                Try
                                    ' Both the program name and the current culture language are
                                    ' formatted into the launcher's command line.
                                    Dim args = String.Format(StringDecoder.GetString(-2143487858), programName, LanguageManager.Current.CurrentCultureLanguage)
                                    Dim currentAppStartInfo = New ProcessStartInfo(pFile, args) With
                                        {
                                            .UseShellExecute = True
                                        }
                                    ' A failure to start is swallowed, so this action reports True
                                    ' even when nothing was launched.
                                    ProcessExtension.StartOneInstance(currentAppStartInfo)
                                Catch

                                End Try

                            End If
                        Case StringDecoder.GetString(-2143487776) '关闭执行程序
                            Dim programName = package.Data.GetValue(StringDecoder.GetString(-2143487764)).Value(Of String)()
                            Dim pFile = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143487751))
                            If System.IO.File.Exists(pFile) Then
                                Try
                                    ' Loops until no running process matches the launcher path.
                                    ' Kill does not wait for the process to exit, so the same
                                    ' process can be found and killed again on a later pass. Any
                                    ' exception, such as a denied Kill, ends the loop through the
                                    ' Catch.
                                    While True
                                        Dim pro = ProcessExtension.FindProcessByFileName(pFile)
                                        If pro Is Nothing Then
                                            Exit While
                                        Else
                                            pro.Kill()
                                        End If
                                    End While
                                Catch

                                End Try
                            End If
                    End Select

                Case StringDecoder.GetString(-2143486115)
                    Select Case package.Action
                        Case StringDecoder.GetString(-2143487836)
                            If MainController2.GetInstance().GetMode() = DisplayMode.Annotation Then
                                MainController2.GetInstance().GetStrokeWindow().RaiseAction(ToolbarWindow2.ToolbarAction.Exit)
                            End If
                            MainController2.GetInstance().GetMainWindow().ShowBoard()
                    End Select
            End Select
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
