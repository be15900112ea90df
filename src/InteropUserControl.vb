' Hosts a Windows Forms control that is loaded at run time from an assembly file, inside a user
' control exposed to COM as an ActiveX control. LoadControl creates the hosted control, hooks each
' of its events whose handler type is a nested delegate to MainHandler, and docks it to fill this
' control. MainHandler passes those events on to the COM host through ControlRaisedEvent and keeps
' the last name and data in public fields. ExecuteMethod calls the hosted control's methods by
' name, and GetValidNamespaces and GetValidMethods list the types and methods it can use.
' ExecuteMethod relies on the fields that LoadControl sets, so LoadControl must run first.
Imports System.Runtime.InteropServices
Imports Microsoft.InteropFormTools
Imports System.Reflection


<ComClass(InteropUserControl.ClassId, InteropUserControl.InterfaceId, InteropUserControl.EventsId)> _
Partial Public Class InteropUserControl
    Inherits UserControl

    ''' <summary>
    ''' The three GUIDs given to ComClass fix the COM identities of the class, its interface and its
    ''' event interface, so changing any of them breaks clients already bound to the registered
    ''' control.
    ''' </summary>
    Public Const ClassId As String = "336d9163-5ef9-42d9-ab87-467d2a6775ae"
    Public Const InterfaceId As String = "b9490c68-3ecb-4a00-b99e-ea7300410c65"
    Public Const EventsId As String = "1d03c319-74d5-4512-a2c9-44291f443d08"

    ''' <summary>
    ''' Runs when the assembly is registered for COM and passes the type to the Interop Forms
    ''' Toolkit registration helper.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    ''' <summary>
    ''' Counterpart of Register, run when the assembly is unregistered for COM.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

#Region "Common ActiveX Control Properties"

    ''' <summary>
    ''' Declared with Shadows so the member belongs to this class, whose own members ComClass
    ''' exposes; it only forwards to the base property.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' COM hosts pass colors as OLE color integers, so the getter and setter convert through the
    ''' toolkit helpers in each direction.
    ''' </summary>
    Public Shadows Property ForegroundColor() As Int32
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal value As Int32)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    Public Shadows Property BackgroundColor() As Int32
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal value As Int32)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing and the setter always clears the base image; a non-null
    ''' value first shows an information message box.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
            If Not value Is Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Losing focus is handed to the toolkit focus helper.
    ''' </summary>
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

#End Region

#Region "Control Specific"

    ''' <summary>
    ''' The hosted control, Nothing until LoadControl runs; ExecuteMethod before loading finds no
    ''' type and reports the class name as invalid, with an empty name.
    ''' </summary>
    Dim ctrl As Control = Nothing
    Private dllAssembly As Reflection.Assembly = Nothing
    Private dllControlNamespace As String = String.Empty

    ''' <summary>
    ''' Both arguments are ByRef, so a host handler can change the name or data; MainHandler stores
    ''' the changed values and hands them back to the hosted control's raising code.
    ''' </summary>
    Public Delegate Sub RequestEventHandler(ByRef BELMEVELEvent As String, ByRef BELMEVELEventData As String)

    'Raise an event for the VB Shell
    Public Event ControlRaisedEvent As RequestEventHandler

    ''' <summary>
    ''' Hold the last event as seen after the host's handlers have run, since MainHandler writes
    ''' them only after RaiseEvent returns.
    ''' </summary>
    Public BELMEVELEvent As String
    Public BELMEVELEventData As String
    ''' <summary>
    ''' Holds the delegate made in the latest pass of LoadControl's event loop.
    ''' </summary>
    Dim d As [Delegate]

    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'OnCreateControl is not called by the MSFORMS host when added
        'Therefore to ensure that control is firing events we need to call this
        'manually.
        Me.OnCreateControl()

    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Win32 message numbers used below.
        Const WM_SETFOCUS As Int32 = &H7, WM_PARENTNOTIFY As Int32 = &H210, _
        WM_DESTROY As Int32 = &H2, WM_LBUTTONDOWN As Int32 = &H201, WM_RBUTTONDOWN As Int32 = &H204

        Select Case m.Msg

            Case WM_SETFOCUS
                Me.OnEnter(New System.EventArgs)

            ' A left or right button press in a child window is reported here; Enter is raised
            ' only when focus is not already inside this control, so clicks between children do
            ' not repeat it.
            Case WM_PARENTNOTIFY
                If m.WParam.ToInt32 = WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN Then
                    If Not Me.ContainsFocus Then
                        Me.OnEnter(New System.EventArgs)
                    End If
                End If

            ' The control disposes itself when its window is destroyed, unless it is already
            ' disposed or disposing.
            Case WM_DESTROY
                If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                    Me.Dispose()
                End If

        End Select

        ' Every message, handled above or not, still reaches the base procedure.
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Each added child, including the control added by LoadControl, has ValidationHandler wired up
    ''' through the toolkit helper.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf Me.ValidationHandler)
    End Sub

    ''' <summary>
    ''' Leaves early while focus stays among the children; once focus has left, raises Leave and, if
    ''' CausesValidation is set, Validating, then returns focus to the active child on cancel or
    ''' raises Validated otherwise.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)

        If Me.ContainsFocus Then Exit Sub

        ' Now wire events to Me as appropriate.
        Me.OnLeave(e)
        If Me.CausesValidation Then
            Dim args As New System.ComponentModel.CancelEventArgs
            Me.OnValidating(args)
            If args.Cancel AndAlso Me.ActiveControl IsNot Nothing Then
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If

    End Sub

    'Control Raising Events from BELMEVEL
    <InteropFormMethod()> _
   Public Sub LoadControl(ByVal ControlPath As String, ByVal ControlNamespace As String)

        ' A missing file throws FileNotFoundException; any later failure is thrown on by the catch
        ' below.
        If Not IO.File.Exists(ControlPath) Then
            Throw New IO.FileNotFoundException
        End If

        Try
            dllAssembly = Assembly.LoadFile(ControlPath)
            ' Both CreateInstance and GetType below ignore the case of the type's full name.
            ctrl = dllAssembly.CreateInstance(ControlNamespace, True)
            dllControlNamespace = ControlNamespace
            ' An unknown type name gives Nothing here, and the GetEvents call then throws, which
            ' the catch passes on.
            Dim ctrltype As Type = dllAssembly.GetType(ControlNamespace, False, True)
            For Each controlEvent As EventInfo In ctrltype.GetEvents
                ' Reflection writes nested type names with "+", so an event typed
                ' "Ns.MyControl+RequestEventHandler" is hooked while one typed System.EventHandler
                ' is not; CreateDelegate throws unless the delegate matches MainHandler's two
                ' ByRef String parameters.
                If controlEvent.EventHandlerType.FullName.Contains("+") Then
                    Dim handlerType As Type = controlEvent.EventHandlerType
                    Dim theHandler As Reflection.MethodInfo = GetType(InteropUserControl).GetMethod("MainHandler", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    d = [Delegate].CreateDelegate(handlerType, Me, theHandler)
                    Dim addMethod As Reflection.MethodInfo = controlEvent.GetAddMethod
                    Dim args(0) As Object
                    args(0) = d
                    ' Calls the event's add accessor on the hosted control, attaching MainHandler
                    ' bound to this instance.
                    addMethod.Invoke(ctrl, args)
                End If
            Next

            ctrl.Dock = DockStyle.Fill

            ' Adding the child raises ControlAdded, which wires up validation for it.
            MyBase.Controls.Add(ctrl)

        Catch ex As Exception
            Throw

        End Try

    End Sub

    'Events coming from BELMEVEL Core
    Private Sub MainHandler(ByRef EventName As String, ByRef XmlString As String)

        Try

            ' Names starting with "executescript" or "dorefresh", in any case, have their data
            ' written to a new temp file, and the data becomes "file:" followed by that file's
            ' path.
            If EventName.ToLower.StartsWith("executescript") Or EventName.ToLower.StartsWith("dorefresh") Then

                Dim tempFile As String = System.IO.Path.GetTempFileName()
                System.IO.File.AppendAllText(tempFile, XmlString)
                XmlString = "file:" + tempFile

            End If

            ' Host handlers run synchronously before the fields below are set.
            RaiseEvent ControlRaisedEvent(EventName, XmlString)

            BELMEVELEvent = EventName
            BELMEVELEventData = XmlString

        Catch ex As Exception
            Throw ex

        End Try

    End Sub

    <InteropFormMethod()> _
    Public Function ExecuteMethod(ByVal MethodName As String, _
                            Optional ByVal ParamString1 As String = "", _
                            Optional ByVal ParamString2 As String = "") As String

        Dim myMethodInfo As MethodInfo
        Dim maxParams As Object()
        Dim _type As Type
        Dim returnString As String = String.Empty

        Try
            _type = ctrl.GetType()
        Catch ex As Exception
            _type = Nothing
        End Try

        If _type Is Nothing Then
            Throw New Exception(String.Format("The ClassName '{0}' is invalid", dllControlNamespace))
        End If

        'Set myMethodInfo with the MethodName specified for the given type.
        myMethodInfo = Nothing
        Try
            ' GetMethod matches public methods by exact name; an ambiguous overload throws,
            ' leaving Nothing and the invalid-name error below.
            myMethodInfo = _type.GetMethod(MethodName)
        Catch ex As Exception
            myMethodInfo = Nothing
        End Try

        ' For the exact name "UnLoadControl", MainHandler is detached from the same
        ' nested-delegate events before the call; a new delegate with the same target and method
        ' equals the one added, so removal works, and errors there are ignored.
        If MethodName = "UnLoadControl" Then
            Try
                Dim ctrltype As Type = dllAssembly.GetType(dllControlNamespace, False, True)
                For Each controlEvent As EventInfo In ctrltype.GetEvents
                    If controlEvent.EventHandlerType.FullName.Contains("+") Then
                        Dim handlerType As Type = controlEvent.EventHandlerType
                        Dim theHandler As Reflection.MethodInfo = GetType(InteropUserControl).GetMethod("MainHandler", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        Dim removeMethod As Reflection.MethodInfo = controlEvent.GetRemoveMethod
                        Dim args(0) As Object
                        args(0) = [Delegate].CreateDelegate(handlerType, Me, theHandler)
                        removeMethod.Invoke(ctrl, args)
                    End If
                Next

            Catch ex As Exception

            End Try
        End If

        ' This check follows the detach step, so an unknown "UnLoadControl" still detaches the
        ' handlers before the error is thrown.
        If myMethodInfo Is Nothing Then
            Throw New Exception(String.Format("The MethodName '{0}' is invalid", MethodName))
        End If


        ' Two strings are always passed, so a method with another parameter count fails inside
        ' Invoke and its message text is returned.
        maxParams = New Object() {ParamString1, ParamString2}

        Try
            Dim ret As Object = myMethodInfo.Invoke(ctrl, maxParams)
            ' Failures here come back as the exception message text instead of being thrown; a
            ' Nothing result, as from a Sub, leaves the result empty.
            If ret IsNot Nothing Then returnString = ret.ToString
        Catch ex As Exception
            Return ex.Message
        End Try

        Return returnString

    End Function


    ''' <summary>
    ''' Loads the assembly on its own without touching the hosted control's fields; unlike
    ''' LoadControl, the type lookup here is case-sensitive, and an unknown type makes GetMethods
    ''' return that error's message.
    ''' </summary>
    <InteropFormMethod()> _
   Public Function GetValidMethods(ByVal PathToAssembly As String, ByVal ControlNameSpace As String) As String
        Dim ReturnString As String = ""

        Try
            Dim dllAssembly As Reflection.Assembly = Assembly.LoadFile(PathToAssembly)
            Dim ctrltype As Type = dllAssembly.GetType(ControlNameSpace, False)

            GetMethods(ctrltype, ReturnString)

        Catch ex As Exception
            ReturnString = ex.Message

        End Try

        Return ReturnString

    End Function

    ''' <summary>
    ''' Appends "Name;" for each public instance method declared on the type that takes exactly two
    ''' String parameters, skipping accessors, then repeats for base types; the result comes back
    ''' through ReturnString, and the return value is always Nothing. Methods Foo(String, String)
    ''' and Bar(Integer) give "Foo;".
    ''' </summary>
    Public Function GetMethods(ByVal _Type As Type, ByRef ReturnString As String) As Object

        Try

            Dim methodInfos As MethodInfo() = _Type.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public)
            Dim takesTwoStrings As Boolean
            Dim myParamInfoArray As ParameterInfo()

            For Each myMethodInfo As MethodInfo In methodInfos

                ' Only methods taking two String parameters, the arguments ExecuteMethod passes,
                ' are listed.
                takesTwoStrings = False
                myParamInfoArray = myMethodInfo.GetParameters()

                If myParamInfoArray.Length = 2 Then
                    takesTwoStrings = True
                    Dim myPInfo As ParameterInfo
                    For Each myPInfo In myParamInfoArray
                        ' A ByRef String parameter has the type name "String&", so such a method
                        ' is not listed.
                        If myPInfo.ParameterType.Name.ToLower <> "string" Then
                            takesTwoStrings = False
                        End If
                    Next
                End If

                If takesTwoStrings Then

                    If myMethodInfo.Name.ToLower.StartsWith("add_") Or _
                     myMethodInfo.Name.ToLower.StartsWith("remove_") Or _
                     myMethodInfo.Name.ToLower.StartsWith("get_") Or _
                     myMethodInfo.Name.ToLower.StartsWith("set_") Then

                        Continue For
                    End If

                    ReturnString = ReturnString + myMethodInfo.Name + ";"

                End If

            Next

            Dim basetype As Type = _Type.BaseType

            If Not basetype Is Nothing Then

                ' The walk stops at a base whose name starts with "usercontrol", so UserControl's
                ' own methods are not listed; a control deriving straight from Control continues
                ' up to Object.
                If Not basetype.Name.ToLower.StartsWith("usercontrol") Then

                    GetMethods(basetype, ReturnString)

                End If

            End If

        Catch ex As Exception

            ' Any error replaces everything gathered so far with its message.
            ReturnString = ex.Message

        End Try

        Return Nothing

    End Function

    <InteropFormMethod()> _
    Public Function GetValidNamespaces(ByVal PathToAssembly As String) As String

        Dim ReturnString As String = ""

        Try

            Dim assem As Reflection.Assembly = Reflection.Assembly.LoadFile(PathToAssembly)
            Dim typeArray As Type() = assem.GetTypes

            For Each typeItem As Type In typeArray

                ' Only top-level public types pass, since nested public types report IsPublic as
                ' False; names are joined as "Ns.A;Ns.B;".
                If Not typeItem.IsNotPublic And typeItem.IsPublic Then

                    ReturnString = ReturnString + typeItem.FullName + ";"

                End If
            Next

        Catch ex As Exception

            ' A failure while loading or reading types returns the exception message in place of
            ' the list.
            ReturnString = ex.Message

        End Try

        Return ReturnString

    End Function

    ''' <summary>
    ''' Accepts only types whose direct base is MulticastDelegate and returns the return type of
    ''' their Invoke method, which is System.Void for RequestEventHandler.
    ''' </summary>
    Private Function GetDelegateReturnType(ByVal EventHandlerDelegate As Type) As Type
        Try
            If EventHandlerDelegate.BaseType IsNot GetType(MulticastDelegate) Then
                Throw New ApplicationException( _
                    "Not a delegate.")
            End If

            Dim Invoke As Reflection.MethodInfo = _
                EventHandlerDelegate.GetMethod("Invoke")

            If Invoke Is Nothing Then
                Throw New ApplicationException( _
                    "Not a delegate.")
            End If

            Return Invoke.ReturnType

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same delegate check; returns the parameter types of Invoke in order, so RequestEventHandler
    ''' gives two ByRef String types, String&amp;.
    ''' </summary>
    Private Function GetDelegateParameterTypes(ByVal EventHandlerDelegate As System.Type) As System.Type()
        Try
            If EventHandlerDelegate.BaseType IsNot GetType(MulticastDelegate) Then
                Throw New ApplicationException("Not a delegate.")
            End If

            Dim Invoke As Reflection.MethodInfo = EventHandlerDelegate.GetMethod("Invoke")

            If Invoke Is Nothing Then
                Throw New ApplicationException("Not a delegate.")
            End If

            Dim ParameterInfos As Reflection.ParameterInfo() = Invoke.GetParameters()
            Dim Types(ParameterInfos.Length - 1) As System.Type

            For i As Integer = 0 To ParameterInfos.Length - 1 Step 1
                Types(i) = ParameterInfos(i).ParameterType
            Next

            Return Types
        Catch ex As Exception
            Throw ex

        End Try
    End Function

#End Region

End Class
