' Stand-in for the Interop Forms Toolkit's assembly Microsoft.InteropFormTools, which no registry serves.
' It holds only the members that InteropUserControl calls, written from those calls.

''' <summary>Marks a method that the toolkit exposes to COM hosts.</summary>
<AttributeUsage(AttributeTargets.Method)> _
Public NotInheritable Class InteropFormMethodAttribute
    Inherits Attribute
End Class

Public NotInheritable Class ComRegistration

    Private Shared Function ControlKey(ByVal t As Type) As String
        Return "CLSID\{" & t.GUID.ToString().ToUpper() & "}\Control"
    End Function

    ''' <summary>Adds the Control key that marks the COM class of t as an ActiveX control.</summary>
    Public Shared Sub RegisterControl(ByVal t As Type)
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ControlKey(t)).Close()
    End Sub

    Public Shared Sub UnregisterControl(ByVal t As Type)
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey(ControlKey(t), False)
    End Sub

End Class

Public NotInheritable Class ActiveXControlHelpers

    Public Shared Function GetOleColorFromColor(ByVal inColor As Color) As Integer
        Return ColorTranslator.ToOle(inColor)
    End Function

    Public Shared Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>Attaches handler to LostFocus of ctl and of every control inside it.</summary>
    Public Shared Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' Plain stand-in: in a real ActiveX container this tells the container of the focus change;
    ''' no such container exists here, so there is nothing to tell.
    ''' </summary>
    Public Shared Sub HandleFocus(ByVal ctl As UserControl)
    End Sub

End Class
