' Each test runs Form1 as the program does: shown, chosen and closed, over a scratch registry
' store and working folder. All tests share both, so they stand in this one class and run one at
' a time.
Public Class Form1Tests
    ''' <summary>
    ''' Both constants are in the lowercase, braced form that Guid.ToString("B") gives, so CurrentIM
    ''' results can be compared with them directly.
    ''' </summary>
    Private Const Keyboard As String = "{5e1a0001-7c2b-4d3e-9f40-a1b2c3d4e5f6}"
    Private Const Handwriting As String = "{5e1a0002-7c2b-4d3e-9f40-a1b2c3d4e5f6}"
    Private Const IniPath As String = "\windows\sipselector.ini"
    Private Const AppsKey As String = "HKEY_LOCAL_MACHINE\Software\Apps"

    <DllImport("coredll.dll")> Private Shared Function SipGetCurrentIM(ByVal clsid As Byte()) As Boolean
    End Function

    <DllImport("coredll.dll")> Private Shared Function SipGetInfo(ByVal info As Integer()) As Boolean
    End Function

    <DllImport("coredll.dll")> Private Shared Function SipShowIM(ByVal flags As Integer) As Integer
    End Function

    <DllImport("coredll.dll")> Private Shared Function SipSetCurrentIM(ByVal clsid As Byte()) As Boolean
    End Function

    ''' <summary>
    ''' Runs once, before any test: a GUID-named scratch folder keeps runs apart, MONO_REGISTRY_PATH
    ''' moves Registry writes into it, and it becomes the working folder.
    ''' </summary>
    Shared Sub New()
        Dim scratch As String = IO.Path.Combine(IO.Path.GetTempPath(), "SipSelector.Tests." & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(scratch)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(scratch, "registry"))
        Environment.CurrentDirectory = scratch
    End Sub

    ' Two input methods, a class whose IsSIPInputMethod is not "1" and one without it; no saved
    ' choice, no current input method and the panel hidden.
    Public Sub New()
        ' Passing False makes a missing key no error, so the first test can start on an empty
        ' store.
        Registry.ClassesRoot.DeleteSubKeyTree("CLSID", False)
        Registry.LocalMachine.DeleteSubKeyTree("Software", False)
        If IO.File.Exists(IniPath) Then IO.File.Delete(IniPath)
        AddClass(Keyboard, "Sample Keyboard", "1")
        AddClass(Handwriting, "Sample Handwriting", "1")
        ' These two classes must stay out of the list, since the listing test expects only the two
        ' input methods.
        AddClass("{5e1a0003-7c2b-4d3e-9f40-a1b2c3d4e5f6}", "Not an input method", "0")
        AddClass("{5e1a0004-7c2b-4d3e-9f40-a1b2c3d4e5f6}", "No input method key", Nothing)
        ' An empty GUID clears the current input method, so a later CurrentIM result can only come
        ' from Form1.
        SipSetCurrentIM(Guid.Empty.ToByteArray())
        SipShowIM(0)
    End Sub

    Private Shared Sub AddClass(ByVal clsid As String, ByVal name As String, ByVal isSIPInputMethod As String)
        Dim key As RegistryKey = Registry.ClassesRoot.CreateSubKey("CLSID\" & clsid)
        ' An empty name sets the key's default value, which the tests expect to appear as the
        ' combo box item text.
        key.SetValue("", name)
        ' Nothing leaves out the IsSIPInputMethod subkey entirely, rather than giving it an empty
        ' value.
        If isSIPInputMethod IsNot Nothing Then
            Dim flag As RegistryKey = key.CreateSubKey("IsSIPInputMethod")
            flag.SetValue("", isSIPInputMethod)
            flag.Flush()
        End If
        key.Flush()
    End Sub

    Private Shared Function Shown() As Form1
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    Private Shared Function Box(ByVal form As Form1) As ComboBox
        ' A missing "sipbox" control gives Nothing here, so the caller then fails with a null
        ' reference.
        Return CType(form.Controls("sipbox"), ComboBox)
    End Function

    Private Shared Function CurrentIM() As String
        ' Sixteen bytes, the size New Guid needs.
        Dim clsid(15) As Byte
        SipGetCurrentIM(clsid)
        Return New Guid(clsid).ToString("B")
    End Function

    <Fact>
    Public Sub StartListsTheInputMethodsAndSelectsTheSavedOne()
        ' Stored in upper case, so the test also checks that the saved choice matches regardless
        ' of case.
        Registry.SetValue(AppsKey, "VelnovikImSelector", Handwriting.ToUpper())
        Using form As Form1 = Shown()
            Assert.Equal(New Object() {"Sample Keyboard", "Sample Handwriting"}, Box(form).Items.Cast(Of Object)().ToArray())
            Assert.Equal("Sample Handwriting", Box(form).Text)
            ' The constructor cleared the current input method, so this shows that starting
            ' applies the saved choice.
            Assert.Equal(Handwriting, CurrentIM())
        End Using
    End Sub

    <Fact>
    Public Sub TheIniFirstLineBeatsTheRegistryUnlessItIsEmpty()
        Registry.SetValue(AppsKey, "VelnovikImSelector", Keyboard)
        IO.File.WriteAllLines(IniPath, {Handwriting})
        Using form As Form1 = Shown()
            Assert.Equal("Sample Handwriting", Box(form).Text)
        End Using
        ' An empty first line must fall back to the registry's Keyboard even though Handwriting is
        ' on the second line.
        IO.File.WriteAllLines(IniPath, {"", Handwriting})
        Using form As Form1 = Shown()
            Assert.Equal("Sample Keyboard", Box(form).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAKeyboardMakesItCurrentAndShowsThePanel()
        Using form As Form1 = Shown()
            ' Index 1 is Handwriting, because items keep the order of the registered classes.
            Box(form).SelectedIndex = 1
            Assert.Equal(Handwriting, CurrentIM())
            Dim info(13) As Integer
            SipGetInfo(info)
            Assert.Equal(1, info(1))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWithNoneChosenIsRefused()
        Dim messageBoxes As Integer = 0
        ' A Windows Forms Timer ticks on the UI thread, which the modal box keeps pumping while
        ' form.Close waits.
        Using form As Form1 = Shown(), timer As New Timer() With {.Interval = 200}
            ' The refusal's message box is modal: the timer closes it.
            AddHandler timer.Tick, Sub()
                                       ' ToArray takes a snapshot first, since closing a form
                                       ' changes Application.OpenForms during the loop.
                                       For Each open As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToArray()
                                           messageBoxes += 1
                                           open.Close()
                                       Next
                                   End Sub
            timer.Start()
            form.Close()
            Assert.Equal(1, messageBoxes)
            ' A refused close must leave the form open and write no file.
            Assert.False(form.IsDisposed)
            Assert.True(form.Visible)
            Assert.False(IO.File.Exists(IniPath))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingSavesTheChosenKeyboardAndMakesItCurrent()
        IO.File.WriteAllLines(IniPath, {Keyboard})
        ' Read-only, so the test also checks that closing replaces a protected file.
        IO.File.SetAttributes(IniPath, IO.FileAttributes.ReadOnly)
        ' No Using here, because closing a shown form disposes it, and that is asserted.
        Dim form As Form1 = Shown()
        Box(form).SelectedIndex = 1
        ' Clearing the current input method shows that closing, not selecting, makes Handwriting
        ' current.
        SipSetCurrentIM(Guid.Empty.ToByteArray())
        form.Close()
        Assert.True(form.IsDisposed)
        Assert.Equal(Handwriting, Registry.GetValue(AppsKey, "VelnovikImSelector", ""))
        Assert.Equal({Handwriting}, IO.File.ReadAllLines(IniPath))
        Assert.Equal(Handwriting, CurrentIM())
    End Sub

    <Fact>
    Public Sub TrimStringCutsAtTheFirstNull()
        ' Both calls return "abc": the text is cut at the first null, and a string with no null
        ' comes back whole.
        Assert.Equal("abc", Form1.TrimString("abc" & Chr(0) & "d" & Chr(0)))
        Assert.Equal("abc", Form1.TrimString("abc"))
    End Sub
End Class
