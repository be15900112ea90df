''' <summary>
''' Does a COM host's part: Example.exe assembly type [method [param1 [param2]]] puts an InteropUserControl on a
''' form, loads the type into it, prints what it lists, relays and returns, and keeps the form open until closed.
''' </summary>
Module Example

    Sub Main(ByVal args As String())
        Dim path As String = IO.Path.GetFullPath(args(0))
        Dim host As New InteropUserControl With {.Dock = DockStyle.Fill}
        Console.WriteLine("GetValidNamespaces: " & host.GetValidNamespaces(path))
        Console.WriteLine("GetValidMethods: " & host.GetValidMethods(path, args(1)))
        AddHandler host.ControlRaisedEvent, Sub(ByRef name As String, ByRef data As String) Console.WriteLine("ControlRaisedEvent: " & name & " " & data)

        Dim form As New Form With {.Text = args(1)}
        form.Controls.Add(host)
        host.LoadControl(path, args(1))
        If args.Length > 2 Then
            Console.WriteLine("ExecuteMethod: " & host.ExecuteMethod(args(2), If(args.Length > 3, args(3), ""), If(args.Length > 4, args(4), "")))
            Console.WriteLine("BELMEVELEvent: " & host.BELMEVELEvent)
            Console.WriteLine("BELMEVELEventData: " & host.BELMEVELEventData)
        End If
        Application.Run(form)
    End Sub

End Module
