Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Public Class Form1

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent

    End Sub

    ''' <summary>
    ''' Registry value type codes used by RegQueryValueExW and RegSetValueExW. REG_NONE serves as
    ''' the starting type before each query, and the call overwrites it with the stored type.
    ''' </summary>
    Public Const REG_NONE As Integer = 0
    Public Const REG_SZ As Integer = 1
    Public Const REG_EXPAND_SZ As Integer = 2
    Public Const REG_BINARY As Integer = 3
    Public Const REG_DWORD As Integer = 4

    ''' <summary>
    ''' Values that RegCreateKeyExW writes to lpdwDisposition, telling whether the key was created
    ''' or already existed.
    ''' </summary>
    Public Enum KeyDisposition
        REG_CREATED_NEW_KEY = 1
        REG_OPENED_EXISTING_KEY = 2
    End Enum


    ''' <summary>
    ''' Predefined root handles. They are passed as UInteger wherever an opened key handle would go,
    ''' and HKEY_CLASSES_ROOT is the root searched when listing input methods.
    ''' </summary>
    Public Enum RootKey As UInteger
        HKEY_CLASSES_ROOT = &H80000000UI
        HKEY_CURRENT_USER = &H80000001UI
        HKEY_LOCAL_MACHINE = &H80000002UI
        HKEY_USERS = &H80000003UI
    End Enum
    ''' <summary>
    ''' Pairs a class key with its display name; both are fixed at construction.
    ''' </summary>
    Private Structure SIPDesc
        Private m_clsid As String
        Private m_name As String
        Public ReadOnly Property Clsid() As String
            Get
                Return m_clsid
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property
        Public Sub New(ByVal clsid As String, ByVal name As String)
            m_clsid = clsid
            m_name = name
        End Sub
    End Structure
    ''' <summary>
    ''' Entry point: runs the message loop on the default Form1 instance until it closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

    ''' <summary>
    ''' Registry calls into coredll.dll; each returns 0 on success, which is the only result the
    ''' callers test for.
    ''' </summary>
    Declare Function RegOpenKeyExW Lib "coredll.dll" (ByVal hKey As UInteger, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As UInteger) As Integer
    Declare Ansi Function RegCreateKeyExW Lib "coredll" Alias "RegCreateKeyExW" (ByVal hKey As UInteger, ByVal lpSubKey As String, ByVal lpReserved As UInteger, ByVal lpClass As String, ByVal dwOptions As UInteger, ByVal samDesired As UInteger, ByVal lpSecurityAttributes As IntPtr, ByRef phkResult As UInteger, ByRef lpdwDisposition As UInteger) As Integer

    'get value for a key name/value pair
    Public Declare Function RegQueryValueExW Lib "coredll.dll" (ByVal hKey As UInteger, ByVal lpValueName As String, ByVal lpReserved As UInteger, ByRef lpType As UInteger, ByVal lpData() As Byte, ByRef lpcbData As UInteger) As Integer
    Public Declare Function RegSetValueExW Lib "coredll.dll" (ByVal hKey As UInteger, ByVal lpValueName As String, ByVal lpReserved As UInteger, ByVal lpType As UInteger, ByVal lpData As Byte(), ByVal lpcbData As UInteger) As Integer
    Public Declare Function RegDeleteValueW Lib "coredll.dll" (ByVal hKey As UInteger, ByVal lpValueName As String) As Integer
    Public Declare Function RegDeleteKeyW Lib "coredll.dll" (ByVal hKey As UInteger, ByVal lpSubKey As String) As Integer
    Public Declare Function RegCloseKey Lib "coredll.dll" (ByVal hKey As UInteger) As Integer
    ''' <summary>
    ''' Name is filled with up to cbName characters and cbName is set to the count actually written,
    ''' so the caller must reset it before every call.
    ''' </summary>
    Public Declare Function RegEnumKeyEx Lib "coredll.dll" (ByVal hKey As UInteger, ByVal dwIndex As UInteger, ByVal Name As String, ByRef cbName As UInteger, ByVal dwReserved As IntPtr, ByVal [Class] As String, ByRef cbClass As UInteger, ByVal LWT As IntPtr) As Integer

    'set the global IM
    <DllImport("Coredll.dll")> Public Shared Function SipSetCurrentIM(ByVal clsid As Byte()) As Boolean

    End Function

    'show/hide the SIP
    Private Declare Function SipShowIM Lib "coredll.dll" Alias "SipShowIM" (ByVal flags As Integer) As Integer

    ''' <summary>
    ''' Display name of the saved input method; it stays empty when the saved class key is not among
    ''' the listed ones.
    ''' </summary>
    Dim savedName As String = ""
    ''' <summary>
    ''' Class key to restore, read at load from the registry and then the ini file, and applied
    ''' again on close.
    ''' </summary>
    Dim savedClsid As String = ""
    Private SIPList As ArrayList
    ''' <summary>
    ''' Kept in the same order as sipbox.Items, so a selected index maps straight to its class key.
    ''' </summary>
    Private clsids As New List(Of String)()
    ''' <summary>
    ''' On close, the chosen class key is written to the same registry value and ini file that
    ''' Form1_Load reads back; closing is refused while nothing is selected.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If (sipbox.Text = "") Then
            MsgBox("Selezionare prima una Tastiera!")
            e.Cancel = True
            Return
        End If
        SipShowIM(0)
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Apps", "VelnovikImSelector", clsids(sipbox.SelectedIndex), RegistryValueKind.String)
        Dim percorsini As String = "\windows\sipselector.ini"
        ' Resetting the attributes to Normal lets Delete remove a read-only or hidden file.
        If (System.IO.File.Exists(percorsini) = True) Then
            Dim source As New IO.FileInfo(percorsini)
            source.Attributes = IO.FileAttributes.Normal
            source.Delete()
        End If
        ' Any error here is swallowed, so writing the new file still goes ahead.
        Try
            System.IO.File.Delete(percorsini)
        Catch ex As Exception
        End Try
        ' False overwrites the file; it only ever holds the class key as its first line.
        Dim writer As New System.IO.StreamWriter(percorsini, False)
        writer.WriteLine(clsids(sipbox.SelectedIndex))
        writer.Close()
        Dim chosenClsid As String = clsids(sipbox.SelectedIndex)
        ' An empty entry leaves savedClsid at its earlier value.
        If Not (chosenClsid = "") Then
            savedClsid = chosenClsid
        End If
        ' A class key that Guid cannot parse throws, and the empty catch leaves the current input
        ' method unchanged.
        Try
            Dim myGuid As Guid = New Guid(savedClsid)
            SipSetCurrentIM(myGuid.ToByteArray())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A non-empty first line in the ini file overrides the registry value. Listing runs last
    ''' because LoadSIPMethods matches entries against savedClsid.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        savedClsid = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Apps", "VelnovikImSelector", "")
        Dim content As String = ""
        Dim percorsini As String = "\windows\sipselector.ini"
        If (System.IO.File.Exists(percorsini) = True) Then
            Dim reader As New IO.StreamReader(percorsini)
            ' ReadLine returns Nothing for an empty file, and in VB Nothing = "" is True, so that
            ' case counts as empty below.
            content = reader.ReadLine()
            reader.Close()
        End If
        If Not (content = "") Then
            savedClsid = content
        End If
        LoadSIPMethods()
    End Sub
    ''' <summary>
    ''' Cuts a string at its first null character, so "1" &amp; Chr(0) &amp; "x" becomes "1"; a
    ''' string with no null comes back whole.
    ''' </summary>
    Public Shared Function TrimString(ByVal s As String) As String

        Dim i As Integer = s.IndexOf(Chr(0), 0)
        Return If(i >= 0, s.Substring(0, i), s)
    End Function
    ''' <summary>
    ''' Lists every class under HKEY_CLASSES_ROOT\CLSID whose IsSIPInputMethod subkey has the
    ''' default value "1", showing the class key's own default value as its name.
    ''' </summary>
    Private Sub LoadSIPMethods()

        sipbox.Items.Clear()

        Dim key As UInteger = 0
        clsids.Clear()
        RegOpenKeyExW(RootKey.HKEY_CLASSES_ROOT, "CLSID", 0, 0, key)
        Dim keyNameSize As UInteger = 255
        Dim keyClassSize As UInteger = 255
        Dim index As UInteger
        Dim keyName As String
        Dim keyClass As String
        ' Space-filled buffers give the API 255 characters to write into.
        keyName = New String(" "c, CInt(keyNameSize))
        keyClass = New String(" "c, CInt(keyClassSize))
        index = 0
        ' Enumeration stops at the first nonzero result, normally once index passes the last
        ' subkey.
        While RegEnumKeyEx(key, index, keyName, keyNameSize, IntPtr.Zero, keyClass, keyClassSize, _
            IntPtr.Zero) = 0

            ' The index advances before any checks, so a skipped class never stalls the loop.
            index = index + 1
            ' keyNameSize now holds the characters written, so this drops the space padding past
            ' the key name.
            Dim clsid As String = keyName.Substring(0, CInt(keyNameSize))
            Dim subKey As UInteger = 0
            Dim retVal As Integer = RegOpenKeyExW(key, clsid & "\IsSIPInputMethod", 0, 0, subKey)
            If retVal = 0 Then 'if the key was opened
                Dim dataSize As UInteger = 4
                Dim data As Byte()
                Dim dataType As UInteger = REG_NONE
                data = New Byte(CInt(dataSize - 1)) {}
                'verify that this is a valid SIP selection
                retVal = RegQueryValueExW(subKey, "", 0, dataType, data, dataSize)
                ' dataSize now holds the bytes written. Four bytes fit "1" plus its
                ' terminating null in UTF-16. A longer value makes the query fail, and the class
                ' is skipped.
                If (retVal = 0) AndAlso (TrimString(System.Text.Encoding.Unicode.GetString(data, 0, CInt(dataSize))) = "1") Then
                    ' 255 bytes leave room for 127 UTF-16 characters of display name plus part of
                    ' a null.
                    dataSize = 255
                    dataType = REG_NONE
                    data = New Byte(CInt(dataSize - 1)) {}
                    Dim clsidKey As UInteger = 0
                    retVal = RegOpenKeyExW(key, clsid, 0, 0, clsidKey)
                    If retVal = 0 Then
                        'get name of sip, add to sipbox via the CLSID link, select current one
                        retVal = RegQueryValueExW(clsidKey, "", 0, dataType, data, dataSize)
                        If retVal = 0 Then
                            ' dataSize includes the terminating null. For example, a 10-character
                            ' name gives 22 bytes, which decode to 11 characters, and TrimString
                            ' drops the last one.
                            Dim displayName As String = TrimString(System.Text.Encoding.Unicode.GetString(data, 0, CInt(dataSize)))
                            sipbox.Items.Add(displayName)
                            ' The saved class key is compared without regard to case. savedName keeps
                            ' the display name, which is what sipbox.Text can select.
                            If (UCase(clsid) = UCase(savedClsid)) Then
                                savedName = displayName
                            End If
                            ' The class name is added only next to its display name, so clsids(i)
                            ' always matches sipbox.Items(i).
                            clsids.Add(clsid)
                        End If
                        ' Each handle opened in the loop is closed in the same pass, so handles do
                        ' not pile up across iterations.
                        RegCloseKey(clsidKey)
                    End If
                End If
                RegCloseKey(subKey)
            End If
            ' RegEnumKeyEx overwrote both sizes with the lengths it used, so they are restored
            ' before the next call.
            keyNameSize = 255
            keyClassSize = 255
        End While
        RegCloseKey(key)
        ' savedName is set only when the saved class key turned up in this listing.
        If Not (savedName = "") Then
            sipbox.Text = savedName
        End If
    End Sub
    ''' <summary>
    ''' Each selection change hides the panel, makes the chosen class the current input method, and
    ''' shows the panel again. ToByteArray supplies the 16-byte CLSID layout that SipSetCurrentIM
    ''' takes.
    ''' </summary>
    Private Sub sipbox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles sipbox.SelectedIndexChanged

        SipShowIM(0)
        Dim myGuid As Guid = New Guid(clsids(sipbox.SelectedIndex))
        SipSetCurrentIM(myGuid.ToByteArray())
        SipShowIM(1)
    End Sub


End Class
