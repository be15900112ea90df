<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests change process-wide state, namely the registry under HKEY_CLASSES_ROOT and the forms
''' that the application has open, so the attribute above turns off parallel runs for the whole
''' assembly.
''' </summary>
Public Class InteropUserControlTests

    <Fact>
    Public Sub RegisterAndUnregisterAsRegasmDoes()
        Dim t As Type = GetType(InteropUserControl)
        Dim key As String = "CLSID\{" & InteropUserControl.ClassId.ToUpper() & "}\Control"
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        ' Finds the registration hooks by their attributes, as regasm does. Single fails unless
        ' exactly one private shared method carries each attribute.
        Dim register = t.GetMethods(flags).Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), False))
        Dim unregister = t.GetMethods(flags).Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComUnregisterFunctionAttribute), False))

        ' The test needs rights to write HKEY_CLASSES_ROOT. Unregistering removes only the Control
        ' subkey, so OpenSubKey returns Nothing afterwards.
        register.Invoke(Nothing, New Object() {t})
        Assert.NotNull(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(key))
        unregister.Invoke(Nothing, New Object() {t})
        Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(key))
    End Sub

    <Fact>
    Public Sub ColoursAreOleIntegers()
        Using c As New InteropUserControl
            ' OLE colours are 0x00BBGGRR integers. &HFF is therefore red and &HFF0000 is blue. The
            ' getters convert back to the same integers.
            c.ForegroundColor = &HFF
            c.BackgroundColor = &HFF0000
            Assert.Equal(Color.Red.ToArgb(), c.ForeColor.ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), c.BackColor.ToArgb())
            Assert.Equal(&HFF, c.ForegroundColor)
            Assert.Equal(&HFF0000, c.BackgroundColor)
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundImageIsNeverKept()
        Using c As New InteropUserControl
            c.BackgroundColor = &HFF0000
            Dim shown As String = Nothing
            ' Setting BackgroundImage is expected to open a blocking form. This WinForms timer
            ' ticks on that form's message loop and closes it, recording its caption, so the
            ' setter can return.
            Dim closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            shown = f.Text
                                            f.Close()
                                        Next
                                    End Sub
            closer.Start()
            Dim red As New Bitmap(8, 8)
            Graphics.FromImage(red).Clear(Color.Red)
            c.BackgroundImage = red
            closer.Stop()
            Assert.NotNull(shown)
            Assert.Null(c.BackgroundImage)
            ' After the image is refused, pixel (4,4) must show the blue BackColor set above.
            Dim drawn As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(drawn, New Rectangle(0, 0, c.Width, c.Height))
            Assert.Equal(Color.Blue.ToArgb(), drawn.GetPixel(4, 4).ToArgb())
        End Using
    End Sub

End Class
