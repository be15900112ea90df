''' <summary>Drives InteropUserControl as a host does, with the stand-in core control loaded by its full path.</summary>
Public Class LoadedControlTests

    ''' <summary>
    ''' CoreControl.dll must be copied next to the test assembly.
    ''' </summary>
    Private Shared ReadOnly CorePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreControl.dll")
    Private Const CoreType As String = "CoreControl.CoreControl"

    ''' <summary>
    ''' Returns a host with the core control already loaded. The caller owns it and disposes it
    ''' through Using.
    ''' </summary>
    Private Shared Function Loaded() As InteropUserControl
        Loaded = New InteropUserControl
        Loaded.LoadControl(CorePath, CoreType)
    End Function

    <Fact>
    Public Sub LoadControlAddsTheControlAsTheOneFilledChild()
        Using host As New InteropUserControl
            ' A missing file surfaces as FileNotFoundException and a missing type as some
            ' exception. Loading into the same host then succeeds and leaves exactly one docked
            ' child.
            Assert.Throws(Of IO.FileNotFoundException)(Sub() host.LoadControl(CorePath & ".missing", CoreType))
            Assert.ThrowsAny(Of Exception)(Sub() host.LoadControl(CorePath, CoreType & "Missing"))
            host.LoadControl(CorePath, CoreType)
            Assert.Equal(CoreType, host.Controls.Cast(Of Control).Single().GetType().FullName)
            Assert.Equal(DockStyle.Fill, host.Controls(0).Dock)
        End Using
    End Sub

    <Fact>
    Public Sub EventsAreRelayedToTheHostAndItsChangesGoBackByRef()
        Using host = Loaded()
            Dim seen As String = Nothing
            AddHandler host.ControlRaisedEvent, Sub(ByRef name As String, ByRef data As String) seen = name & "|" & data
            ' ExecuteMethod returns the called method's result as a string. RaiseCoreEvent returns
            ' its data after the handlers have run, which shows that the relay passes the host's
            ' ByRef changes back to the core control. BELMEVELEvent and BELMEVELEventData keep the
            ' last relayed pair.
            Assert.Equal("<doc/>", host.ExecuteMethod("RaiseCoreEvent", "Saved", "<doc/>"))
            Assert.Equal("Saved|<doc/>", seen)
            Assert.Equal("Saved", host.BELMEVELEvent)
            Assert.Equal("<doc/>", host.BELMEVELEventData)

            ' Both handlers run. This one assigns last, so "Changed" and "by host" are what come
            ' back.
            AddHandler host.ControlRaisedEvent, Sub(ByRef name As String, ByRef data As String)
                                                    name = "Changed"
                                                    data = "by host"
                                                End Sub
            Assert.Equal("by host", host.ExecuteMethod("RaiseCoreEvent", "Saved", "<doc/>"))
            Assert.Equal("Changed", host.BELMEVELEvent)
            Assert.Equal("by host", host.BELMEVELEventData)
        End Using
    End Sub

    <Fact>
    Public Sub ScriptAndRefreshDataGoThroughATempFile()
        Using host = Loaded()
            ' For these two event names the relayed data becomes "file:" followed by a temp file
            ' path, and that file holds the original data. Substring(5) strips "file:". The test
            ' deletes the file itself.
            For Each name In {"executeScriptNow", "DOREFRESH"}
                Dim data As String = host.ExecuteMethod("RaiseCoreEvent", name, "<script/>")
                Assert.StartsWith("file:", data)
                Assert.Equal(data, host.BELMEVELEventData)
                Assert.Equal("<script/>", IO.File.ReadAllText(data.Substring(5)))
                IO.File.Delete(data.Substring(5))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteMethodErrors()
        Using host As New InteropUserControl
            ' With nothing loaded, the class name is empty. Throws(Of Exception) demands that
            ' exact type, not a subclass.
            Assert.Equal("The ClassName '' is invalid", Assert.Throws(Of Exception)(Function() host.ExecuteMethod("RaiseCoreEvent")).Message)
        End Using
        Using host = Loaded()
            Assert.Equal("The MethodName 'Nope' is invalid", Assert.Throws(Of Exception)(Function() host.ExecuteMethod("Nope")).Message)
            ' Focus exists on the loaded control but takes no arguments. Calling it fails, and the
            ' TargetParameterCountException message comes back as the result instead of being
            ' thrown.
            Assert.Equal(New Reflection.TargetParameterCountException().Message, host.ExecuteMethod("Focus"))
        End Using
    End Sub

    <Fact>
    Public Sub UnLoadControlPathCallsTheShownControlAndUnwiresIt()
        Using host = Loaded()
            ' Typed as Object so that late binding reaches the inner TextBox and RaiseCoreEvent.
            Dim shown As Object = host.Controls(0)
            shown.Controls(0).Text = "typed"
            ' Text was typed, so UnLoadControl returns True, formatted as "True".
            Assert.Equal("True", host.ExecuteMethod("UnLoadControl"))
            ' After unloading, the core control's event no longer reaches the host, so
            ' BELMEVELEvent stays Nothing.
            shown.RaiseCoreEvent("Saved", "<doc/>")
            Assert.Null(host.BELMEVELEvent)
        End Using
    End Sub

    <Fact>
    Public Sub ListsMethodsAndTypes()
        Using host As New InteropUserControl
            ' The expected lists exclude inherited members. Each entry ends with ";".
            Assert.Equal("RaiseCoreEvent;UnLoadControl;", host.GetValidMethods(CorePath, CoreType))
            Assert.Equal(CoreType & ";", host.GetValidNamespaces(CorePath))
            Dim bad As String = CorePath & ".missing"
            ' The expected text is taken from Assembly.LoadFile on the same path, so the host
            ' returns the load error's message instead of throwing.
            Dim message As String = Assert.ThrowsAny(Of IO.IOException)(Function() Reflection.Assembly.LoadFile(bad)).Message
            Assert.Equal(message, host.GetValidMethods(bad, CoreType))
            Assert.Equal(message, host.GetValidNamespaces(bad))
        End Using
    End Sub

    ''' <summary>The outside control is in another window, as a COM host's are, so WinForms raises nothing itself.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub FocusLeavingTheLoadedControlValidates(ByVal cancel As Boolean)
        Using form As New Form, other As New Form, host = Loaded()
            Dim outside As New TextBox
            form.Controls.Add(host)
            other.Controls.Add(outside)
            form.Show()
            other.Show()
            Dim seen As New List(Of String)
            AddHandler host.Leave, Sub() seen.Add("Leave")
            AddHandler host.Validating, Sub(s, e)
                                            seen.Add("Validating")
                                            e.Cancel = cancel
                                        End Sub
            AddHandler host.Validated, Sub() seen.Add("Validated")
            ' DoEvents lets each focus change be processed. Focus then moves to another window,
            ' where the host must raise Leave and Validating itself. If Validating cancels,
            ' Validated is skipped and focus stays inside the host.
            host.Controls(0).Controls(0).Focus()
            Application.DoEvents()
            outside.Focus()
            Application.DoEvents()
            Assert.Equal(If(cancel, "Leave,Validating", "Leave,Validating,Validated"), String.Join(",", seen))
            Assert.Equal(cancel, host.ContainsFocus)
        End Using
    End Sub

End Class
