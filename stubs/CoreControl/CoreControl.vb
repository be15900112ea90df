' Stand-in for the core controls that a host has InteropUserControl load from their own assemblies:
' only what InteropUserControl reaches, a TextBox to take focus, an event with its own parameters and
' the methods that ExecuteMethod calls by name.
Public Class CoreControl
    Inherits UserControl

    ''' <summary>Its own parameters give it a nested delegate type, the kind LoadControl wires.</summary>
    Public Event CoreEvent(ByRef EventName As String, ByRef EventData As String)

    Private ReadOnly Editor As New TextBox

    Public Sub New()
        Controls.Add(Editor)
    End Sub

    ''' <summary>Raises CoreEvent with the two strings and returns the data as the handlers left it.</summary>
    Public Function RaiseCoreEvent(ByVal EventName As String, ByVal EventData As String) As String
        RaiseEvent CoreEvent(EventName, EventData)
        Return EventData
    End Function

    ''' <summary>Clears what was typed and tells whether anything was there.</summary>
    Public Function UnLoadControl(ByVal Param1 As String, ByVal Param2 As String) As Boolean
        UnLoadControl = Editor.TextLength > 0
        Editor.Clear()
    End Function

End Class
