Option Explicit On
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms

Imports Microsoft.Win32.Registry
Imports Microsoft.Win32.RegistryValueKind

Imports System.Security.Cryptography

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Collection


#Region " Classi "
''' <summary>
''' Process-wide state and helpers: trace logging through AppTrace, installation settings read from
''' the Windows registry under a key that includes the assembly's Major.Minor version, decryption of
''' stored passwords, and DES encryption of files with a key derived from the assembly's GUID
''' attribute. Nearly all members are Shared, so every caller sees the same flags and trace writer;
''' the constructor and Delay are the only instance members.
''' </summary>
Public Class App

#Region " Variable Area "
    Public Shared ShowErrorMessage As Boolean = True
    Public Shared HasTraced As Boolean = False

    Public Shared ParentHwnd As Integer = 0
    Public Shared ParentArcMap As Boolean = False
    Public Shared ParentForm As System.Windows.Forms.Form = Nothing
    Public Shared BufferFactor As Integer = 1000

    Public Shared CancelEvents As Boolean = False

    Public Shared EditMode As Boolean = False
    Public Shared OpenFormOnCreate As Boolean = False
    Public Shared ModalFormOnCreate As Boolean = False
    Public Shared SearchInDomain As Boolean = False

    Public Shared ManagedTables As New Collection.ArrayList

    Public Shared ShowNavigatorMaxMessage As Boolean = True
    '
    ' Trace Section
    '
    Private Shared m_pTrace As AppTrace
    ''' <summary>
    ''' Backing field for InfoMsgBox; it stays Nothing until the property is first read or
    ''' explicitly assigned.
    ''' </summary>
    Private Shared m_infoMsgBox As IInfoMsgBox

    ''' <summary>
    ''' ShowTrace passes this path to Process.Start, so it must name a file the shell can open; it
    ''' is not set in this class.
    ''' </summary>
    Public Shared TraceFileName As String

    ''' <summary>
    ''' Environment.TickCount values in milliseconds: m_Start is set by each Initialize and feeds
    ''' Elapsed, while m_Last moves forward each time Gap is read.
    ''' </summary>
    Private Shared m_Start As Double = 0
    Private Shared m_Last As Double = 0

    ''' <summary>
    ''' When False, every Trace overload drops Debug messages before formatting them.
    ''' </summary>
    Public Shared LogDebug As Boolean = False

    '
    ' Colors
    '
    Public Shared BackEnabledColor As System.Drawing.Color
    Public Shared BackDisabledColor As System.Drawing.Color
    Public Shared ForeDisabledColor As System.Drawing.Color

    Public Shared SelectableLayer As Boolean
    Public Shared SynchronizeLayer As Boolean
    Public Shared ValidateOnNodeChange As Boolean
    Public Shared AlwaysValidateOnUpdate As Boolean

    Public Shared FlashInterval As Integer
    Public Shared FlashRepeat As Integer
    Public Shared DocumentPath As String
    Public Shared MinimumZoomScale As Integer

    Public Shared ErrorMessageType As Integer

    Public Shared ThematicName As String

    Public Shared CanChangeThematic As Boolean = False

#End Region

#Region " Property in XML "

    Public Shared CompactFileName As String = ""
    Public Shared XmlFileName As String = ""
    Public Shared LastSchemaFileName As String = ""

#End Region

#Region " Status Form "
    ''' <summary>
    ''' Coarse state of the current form, kept in the shared CurrentFormStatus; Other is the resting
    ''' value.
    ''' </summary>
    Public Enum enumFormStatus
        IsLoading = 0
        IsSaving = 1
        IsValidating = 2
        IsChangingSubType = 3
        Other = 4
    End Enum
    Public Shared CurrentDataChangedState As Boolean = False
    Public Shared CurrentFormStatus As enumFormStatus = enumFormStatus.Other
#End Region

    ''' <summary>
    ''' Severity passed to Trace; FormatMessage maps each value except None to a six-character
    ''' column tag, and LogDebug filters only Debug.
    ''' </summary>
    Public Enum logSeverity
        None = 0
        Inform = 1
        Warning = 2
        [Error] = 3
        Stat = 4
        Debug = 5
        Param = 6
    End Enum

    Public Sub New()
    End Sub

#Region " Global Property "
    ''' <summary>
    ''' Lazily creates a WinMsgBox on first read when none was assigned, so callers such as
    ''' ShowTrace always get a dialog object; assigning Nothing brings the default back on the next
    ''' read.
    ''' </summary>
    Public Shared Property InfoMsgBox() As IInfoMsgBox
        Get
            If m_infoMsgBox Is Nothing Then
                m_infoMsgBox = New WinMsgBox
            End If
            Return m_infoMsgBox
        End Get
        Set(ByVal Value As IInfoMsgBox)
            m_infoMsgBox = Value
        End Set
    End Property

#Region " Delay State "
    ''' <summary>
    ''' Days left until the end of a delay period: the machine key's First value (a date) plus Delay
    ''' months, minus today. A result of 0 means the period ends today and a negative one means it
    ''' has passed; if the key or either value is missing, 999 is returned instead.
    ''' </summary>
    Public ReadOnly Property Delay() As Integer

        Get
            Try
                Dim nDelay As String = String.Empty

                Dim nFirstInstall As String = String.Empty

                Dim registry As Microsoft.Win32.RegistryKey
                registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Hardware Profiles\\Security\TPFRMS")
                If Not registry Is Nothing Then
                    nDelay = CType(registry.GetValue("Delay", String.Empty), String)
                    nFirstInstall = CType(registry.GetValue("First", String.Empty), String)
                End If

                ' Or evaluates both sides, and either empty value returns 999 without any parsing.
                If nDelay = String.Empty Or nFirstInstall = String.Empty Then
                    Delay = 999
                    Exit Property
                End If

                Dim FirstDate As Date
                Dim DelayMonths As Double

                ' Both strings are parsed with the current culture, and an unparsable value raises
                ' an exception that the Catch rethrows.
                FirstDate = CType(nFirstInstall, Date)
                DelayMonths = CType(nDelay, Double)

                ' CInt rounds fractional months to the nearest whole number with banker's
                ' rounding, so 2.5 becomes 2. Example: First ten days before today, both in a
                ' thirty-day month, with Delay 1 puts the end date twenty days ahead, giving 20.
                Delay = FirstDate.AddMonths(CInt(DelayMonths)).Subtract(Date.Today).Days

            Catch ex As Exception
                Throw ex
            End Try

        End Get

    End Property
#End Region

#End Region

#Region " Trace Section "
    ''' <summary>
    ''' Restarts the Elapsed/Gap clock on every call but creates the AppTrace writer only while none
    ''' exists, so Title and LogFilename from later calls are ignored.
    ''' </summary>
    Public Shared Sub Initialize(ByVal Title As String, ByVal LogFilename As String)
        m_Start = System.Environment.TickCount
        m_Last = m_Start

        If m_pTrace Is Nothing Then m_pTrace = New AppTrace(Title, LogFilename)
    End Sub

    ''' <summary>
    ''' Closes the writer without clearing m_pTrace, so a later Initialize does not create a new
    ''' writer.
    ''' </summary>
    Public Shared Sub Terminate()
        If Not m_pTrace Is Nothing Then m_pTrace.Close()
    End Sub

    ''' <summary>
    ''' Dumps each row as a numbered header line followed by one "column = value" line per column of
    ''' the row's table; it does nothing until Initialize has created the writer.
    ''' </summary>
    Public Shared Sub TraceRow(ByVal pRows() As DataRow)
        If m_pTrace Is Nothing Then Exit Sub
        ' A failure while writing a row or reading a value is skipped, and execution continues
        ' with the next statement.
        On Error Resume Next

        Dim nRows As Integer = 0
        Dim c As DataColumn
        For Each r As DataRow In pRows
            m_pTrace.Write("** ROW " & nRows & " **********************************************************")
            nRows += 1
            For Each c In r.Table.Columns
                m_pTrace.Write(c.ColumnName & " = " & r.Item(c))
            Next
        Next

    End Sub

    ''' <summary>
    ''' Logs an AppException's message with its XmlElement attached, with no exception object and no
    ''' extra strings; Debug severity is dropped unless LogDebug is set.
    ''' </summary>
    Public Shared Sub Trace(ByVal exc As AppException, Optional ByVal severity As logSeverity = logSeverity.Inform)
        If m_pTrace Is Nothing Then Exit Sub

        '
        ' Devo registrare solo i messaggi Debug se è attiva l'opzione
        '
        If LogDebug = False And severity = logSeverity.Debug Then
            Exit Sub
        End If

        m_pTrace.Write(FormatMessage(exc.Message, severity), Nothing, exc.XmlElement, Nothing)

    End Sub

    ''' <summary>
    ''' Convenience overload that passes Nothing as the extra strings and delegates to the full
    ''' overload, which repeats the Debug check and also returns when no writer exists.
    ''' </summary>
    Public Shared Sub Trace(ByVal Message As String, Optional ByVal severity As logSeverity = logSeverity.Inform, Optional ByVal exc As Exception = Nothing, Optional ByVal pXMLElement As XmlElement = Nothing)

        '
        ' Devo registrare solo i messaggi Debug se è attiva l'opzione
        '
        If LogDebug = False And severity = logSeverity.Debug Then
            Exit Sub
        End If

        '
        ' Trace col nuovo metodo
        '
        Trace(Message, severity, exc, pXMLElement, Nothing)

    End Sub

    ''' <summary>
    ''' Full overload: the message gets the timestamp and severity tag from FormatMessage without
    ''' timing columns, then is written with the exception, the XML element and the extra strings.
    ''' </summary>
    Public Shared Sub Trace(ByVal Message As String, ByVal severity As logSeverity, ByVal exc As Exception, ByVal pXMLElement As XmlElement, ByVal ParamArray list() As [String])

        '
        ' Devo registrare solo i messaggi Debug se è attiva l'opzione
        '
        If LogDebug = False And severity = logSeverity.Debug Then
            Exit Sub
        End If

        If m_pTrace Is Nothing Then Exit Sub

        m_pTrace.Write(FormatMessage(Message, severity), exc, pXMLElement, list)

    End Sub

    ''' <summary>
    ''' Offers to open the trace file only when HasTraced is set, and clears the flag whatever the
    ''' user answers, so the prompt is not repeated until HasTraced is set again.
    ''' </summary>
    Public Shared Sub ShowTrace(ByVal sMsg As String)
        If HasTraced Then
            If InfoMsgBox.Show(sMsg, GetProductNameExtended(), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                System.Diagnostics.Process.Start(TraceFileName)
            End If
            HasTraced = False
        End If
    End Sub

#End Region

#Region " Topoform Info from Registry "
    Public Shared Function GetTopoFormsVersion() As String
        Try
            Dim myAssembly As System.Reflection.Assembly
            Dim myAssemblyName As System.Reflection.AssemblyName
            myAssembly = System.Reflection.Assembly.GetAssembly(GetType(App))
            myAssemblyName = myAssembly.GetName()
            Return myAssemblyName.Version.Major & "." & myAssemblyName.Version.Minor

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_EMPTY_VERSION"))
        End Try
    End Function

    Public Shared Function GetTopoFormsVersionExtended() As String
        Try
            Dim myAssembly As System.Reflection.Assembly
            Dim myAssemblyName As System.Reflection.AssemblyName

            myAssembly = System.Reflection.Assembly.GetAssembly(GetType(App))
            myAssemblyName = myAssembly.GetName()

            With myAssemblyName.Version
                If .Major > 0 And .Minor > 0 And .Build > 0 And .Revision > 0 Then
                    Return .Major & "." & .Minor & "." & .Build & "." & .Revision
                ElseIf (.Major > 0 And .Minor > 0) And .Build Then
                    Return .Major & "." & .Minor & "." & .Build
                Else
                    '5.4 - quinta versione non completa
                    Return .Major & "." & .Minor
                End If

            End With

        Catch ex As Exception
            Throw New AppException(ex, ResMan.GetString("ERR_EMPTY_VERSION"))
        End Try
    End Function

    ''' <summary>
    ''' Returns the registry path relative to HKEY_LOCAL_MACHINE as a string, not an open key, after
    ''' checking that its Application subkey exists; a missing subkey raises an AppException, and
    ''' any other failure is wrapped in one.
    ''' </summary>
    Public Shared Function GetTopoFormsRegistryRoot() As String
        Try
            Dim regKey As String
            regKey = "Software\Welvoto\TopoForms\Version " & GetTopoFormsVersion()

            Dim FormsKey As Microsoft.Win32.RegistryKey
            FormsKey = Microsoft.Win32.Registry.LocalMachine
            Dim registry As Microsoft.Win32.RegistryKey
            registry = FormsKey.OpenSubKey(regKey & "\Application")
            If registry Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_WORKSPACE_EMPTY_PATH"))
            End If

            ' The opened subkey serves only as an existence check.
            Return regKey

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the Path value of the machine Application key and validates it: a missing key, an
    ''' empty value and a directory that does not exist each raise an AppException, the last with
    ''' the path substituted for %0.
    ''' </summary>
    Public Shared Function GetTopoFormsWorkspacePath() As String
        Try
            Dim regKey As String
            regKey = "Software\Welvoto\TopoForms\Version " & GetTopoFormsVersion()

            Dim FormsKey As Microsoft.Win32.RegistryKey
            FormsKey = Microsoft.Win32.Registry.LocalMachine
            Dim registry As Microsoft.Win32.RegistryKey
            registry = FormsKey.OpenSubKey(regKey & "\Application")
            If registry Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_WORKSPACE_EMPTY_PATH"))
            End If

            Dim sPath As String = CType(registry.GetValue("Path", ""), String)
            registry.Close()
            If sPath = String.Empty Then
                Throw New AppException(ResMan.GetString("ERR_WORKSPACE_EMPTY_PATH"))
            End If

            If IO.Directory.Exists(sPath) = False Then
                Throw New AppException(ResMan.GetString("ERR_WORKSPACE_INVALID_PATH").Replace("%0", sPath))
            End If
            ' Guarantees a trailing backslash so callers can append file names directly; a value
            ' that already ends with one is returned as it is.
            sPath = CType(IIf(sPath.EndsWith("\"), sPath, sPath & "\"), String)

            Return sPath

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the integer VRT value from the same machine key that Delay uses; a missing key or
    ''' value gives 0.
    ''' </summary>
    Public Shared Function GetTopoFormsType() As Integer
        Try
            Dim nType As Integer = 0

            Dim registry As Microsoft.Win32.RegistryKey
            registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Hardware Profiles\\Security\TPFRMS")
            If Not registry Is Nothing Then
                nType = CType(registry.GetValue("VRT", 0), Int32)
            End If

            Return nType

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Per-user setting read from HKEY_CURRENT_USER rather than the machine hive used by the path
    ''' getters; a missing key returns an empty string instead of throwing.
    ''' </summary>
    Public Shared Function GetTopoFormsDefaultThematic() As String
        Try
            Dim regKey As String
            regKey = "Software\Welvoto\TopoForms\Version " & GetTopoFormsVersion()

            Dim FormsKey As Microsoft.Win32.RegistryKey
            FormsKey = Microsoft.Win32.Registry.CurrentUser
            Dim registry As Microsoft.Win32.RegistryKey
            registry = FormsKey.OpenSubKey(regKey & "\Application")
            If registry Is Nothing Then
                Return String.Empty
            End If

            Dim sThematicName As String = CType(registry.GetValue("Thematic Default", ""), String)

            Return sThematicName

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores the name that GetTopoFormsDefaultThematic reads back, under the current user's
    ''' versioned Application key.
    ''' </summary>
    Public Shared Sub SetTopoFormsDefaultThematic(ByVal sThematicName As String)
        Try
            Dim regKey As String
            regKey = "Software\Welvoto\TopoForms\Version " & GetTopoFormsVersion()

            Dim FormsKey As Microsoft.Win32.RegistryKey
            FormsKey = Microsoft.Win32.Registry.CurrentUser
            Dim registry As Microsoft.Win32.RegistryKey
            ' The key is opened writable so that SetValue can succeed; when it does not exist yet
            ' it is created, and CreateSubKey also returns a writable key.
            registry = FormsKey.OpenSubKey(regKey & "\Application", True)
            If registry Is Nothing Then
                registry = FormsKey.CreateSubKey(regKey & "\Application")
                registry.Flush()
            End If

            registry.SetValue("Thematic Default", sThematicName)


        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same checks as GetTopoFormsWorkspacePath, but against the machine Local subkey; an empty
    ''' value reuses the workspace-empty message, while a missing key or directory uses the local
    ''' messages.
    ''' </summary>
    Public Shared Function GetTopoFormsLocalPath() As String
        Try
            Dim regKey As String
            regKey = "Software\Welvoto\TopoForms\Version " & GetTopoFormsVersion()

            Dim FormsKey As Microsoft.Win32.RegistryKey
            FormsKey = Microsoft.Win32.Registry.LocalMachine
            Dim registry As Microsoft.Win32.RegistryKey
            registry = FormsKey.OpenSubKey(regKey & "\Local")

            If registry Is Nothing Then
                Throw New AppException(ResMan.GetString("ERR_LOCAL_EMPTY_PATH"))
            End If

            Dim sPath As String = CType(registry.GetValue("Path", ""), String)
            If sPath = String.Empty Then
                Throw New AppException(ResMan.GetString("ERR_WORKSPACE_EMPTY_PATH"))
            End If

            If IO.Directory.Exists(sPath) = False Then
                Throw New AppException(ResMan.GetString("ERR_LOCAL_INVALID_PATH").Replace("%0", sPath))
            End If
            sPath = CType(IIf(sPath.EndsWith("\"), sPath, sPath & "\"), String)

            Return sPath

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Display name as "name vMajor.Minor". If the version lookup throws, only the resource name is
    ''' returned, and if the resources also fail a fixed literal is used, so this never throws.
    ''' </summary>
    Public Shared Function GetProductName() As String
        Try
            Return ResMan.GetString("IDS_APPLICATION_NAME") & " v" & GetTopoFormsVersion
        Catch ex As Exception
            Try
                Return ResMan.GetString("IDS_APPLICATION_NAME")
            Catch ex2 As Exception
                Return "TopoForms"
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Same fallbacks as GetProductName with the longer version string; ShowTrace uses the result
    ''' as the dialog title.
    ''' </summary>
    Public Shared Function GetProductNameExtended() As String
        Try
            Return ResMan.GetString("IDS_APPLICATION_NAME") & " v" & GetTopoFormsVersionExtended
        Catch ex As Exception
            Try
                Return ResMan.GetString("IDS_APPLICATION_NAME")
            Catch ex2 As Exception
                Return "TopoForms"
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Reads any named value from the machine Application key; a missing key or value yields an
    ''' empty string, which AesDecryptPass treats as not configured.
    ''' </summary>
    Public Shared Function GetTopoFormsKey(ByVal regKey As String) As String
        Try
            Dim sBaseKey As String
            sBaseKey = "Software\Welvoto\TopoForms\Version " & GetTopoFormsVersion()

            Dim FormsKey As Microsoft.Win32.RegistryKey
            FormsKey = Microsoft.Win32.Registry.LocalMachine
            Dim registry As Microsoft.Win32.RegistryKey
            registry = FormsKey.OpenSubKey(sBaseKey & "\Application")
            If registry Is Nothing Then
                Return String.Empty
            End If

            Dim sPath As String = CType(registry.GetValue(regKey, ""), String)
            registry.Close()

            Return sPath

        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

#End Region
    
#Region " Decriptatore "
    ''' <summary>
    ''' Decrypts a Base64 string with Rijndael (128-bit block and key, CFB mode, zero padding),
    ''' using hex key and IV strings read by GetTopoFormsKey, and decodes the result as UTF-8.
    ''' </summary>
    Public Shared Function AesDecryptPass(ByVal encrypted As String) As String

        If encrypted = String.Empty Then
            Throw New ArgumentNullException("encrypted")
        End If

        Dim baDecrypted As Byte() = Nothing
        Dim iSize As Integer

        'AesKey
        'AesIV
        Dim AesKey As String = GetTopoFormsKey("AesKey")
        ' When either AesKey or AesIV is not configured, the input is returned unchanged instead
        ' of being decrypted.
        If AesKey = String.Empty Then Return encrypted
        Dim AesIV As String = GetTopoFormsKey("AesIV")
        If AesIV = String.Empty Then Return encrypted

        ' Input that is not Base64 throws a FormatException here, before any cipher object exists.
        Dim baEncrypted As Byte() = System.Convert.FromBase64String(encrypted)

        Dim rij As RijndaelManaged = Nothing

        Try
            rij = New RijndaelManaged

            ' HexStringToByte turns each pair of hex digits into one byte, so the 128-bit key and
            ' IV must each be stored as 32 hex characters.
            With rij
                .Padding = PaddingMode.Zeros
                .Mode = CipherMode.CFB
                .KeySize = 128
                .BlockSize = 128
                .Key = HexStringToByte(AesKey)
                .IV = HexStringToByte(AesIV)
            End With

            Dim transform As ICryptoTransform = rij.CreateDecryptor()

            Using memStream As New System.IO.MemoryStream()

                Using cstream As New CryptoStream(memStream, transform, CryptoStreamMode.Write)
                    cstream.Write(baEncrypted, 0, baEncrypted.Length)
                    ' Zero bytes are appended to reach a block boundary: 20 ciphertext bytes get
                    ' 16 - 4 = 12 more, making 32, and a length that is already a multiple of 16
                    ' gets a whole extra block of 16.
                    Dim paddingLen As Integer = 16 - (baEncrypted.Length Mod 16)
                    If paddingLen <> 0 Then
                        cstream.Write(New Byte(paddingLen) {}, 0, paddingLen)
                    End If
                End Using
                ' GetBuffer returns the stream's whole internal array, which can be longer than
                ' the data, so the result's length is taken from the ciphertext length instead.
                baDecrypted = memStream.GetBuffer()
                iSize = baEncrypted.Length

            End Using

        Finally
            If rij IsNot Nothing Then
                rij.Clear()
            End If
        End Try

        Return System.Text.Encoding.UTF8.GetString(baDecrypted, 0, iSize - 1)

    End Function
#End Region

#Region " Nuovo enigma per la licenza "
    ''' <summary>
    ''' 8-byte DES key and IV used by Encrypt and Decrypt; CreateKey refills TheKey before each use,
    ''' so both directions derive the same key from the same assembly.
    ''' </summary>
    Private Shared TheKey() As Byte = New Byte(7) {}
    Private Shared Vector() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Derives TheKey from the assembly: it takes 8 characters of the GUID attribute string,
    ''' ASCII-encodes them into 8 bytes, hashes those with SHA-1 and keeps the first 8 of the 20
    ''' hash bytes. If the assembly's GUID attribute changes, the key changes and files written
    ''' earlier no longer decrypt to the same content.
    ''' </summary>
    Private Shared Sub CreateKey()
        ' Modello di inizializzazione matrice
        Dim bytesVector As Byte()

        ' Matrice tokenizzazione
        ' Stringa chiave parziale da tokenizzare
        Dim strKey As String = String.Empty

        Dim myAssembly As System.Reflection.Assembly
        myAssembly = System.Reflection.Assembly.GetAssembly(GetType(App))

        Dim objsCustAttr As System.Array
        objsCustAttr = myAssembly.GetCustomAttributes(True)

        Dim lIndex As System.Int32
        For lIndex = 0 To objsCustAttr.Length - 1

            ' Per tutti gli attributi
            ' Determina se Guid
            If TypeOf objsCustAttr(lIndex) Is System.Runtime.InteropServices.GuidAttribute Then
                Dim strAppGUID As String
                ' The first GuidAttribute found is used; Substring(5, 8) takes characters 5
                ' through 12, so the GUID string must be at least 13 characters long.
                strAppGUID = CType(objsCustAttr(lIndex).value, String)

                ' Chiave tokenizzazione stringa chiave parziale
                strKey = strAppGUID.Substring(5, 8)

                Exit For

            End If
        Next

        ' Dimensionamento matrice tokenizzazione
        bytesVector = New Byte(7) {}

        'Instaniziamo il tokenizzatore
        Dim asciiEncoding As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding

        ' Conversione stringa in matrice di byte
        Dim index As Int32 = 0
        ' Eight ASCII characters fill the 8-byte array exactly, one byte per character.
        asciiEncoding.GetBytes(strKey, index, strKey.Length, bytesVector, index)

        ' Mediazione tra sha-1 e Dim bytesVector
        ' usando l'SHA1CryptoServiceProvider
        Dim objsSHA1 As System.Security.Cryptography.SHA1CryptoServiceProvider = New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesHash As Byte() = objsSHA1.ComputeHash(bytesVector)

        ' DES takes a 64-bit key, so only the first 8 hash bytes are copied.
        For index = 0 To 7

            ' Per tutti i byte della matrice bytesHash
            ' Copia i primi 8 byte in TheKey
            TheKey(index) = bytesHash(index)

        Next index

    End Sub 'CreateKey

    ''' <summary>
    ''' Cripta il file.
    ''' </summary>
    ''' <param name="inName">Il nome del file da criptare</param>
    ''' <param name="outName">Il nome del file criptato</param>
    Shared Sub Encrypt(ByVal inName As String, ByVal outName As String)

        ' Encrypts inName with DES into outName and then replaces inName with the result, so on
        ' success only the encrypted file remains, under the original name, and outName no longer
        ' exists.
        Try

            CreateKey()

            Dim crStream As CryptoStream

            Dim bytes As Byte()
            ReDim bytes(4096)

            Dim i As Int64 = 8

            Dim fsin As FileStream = New FileStream(inName, FileMode.Open, FileAccess.Read)
            Dim fsout As FileStream = New FileStream(outName, FileMode.OpenOrCreate, FileAccess.Write)
            ' OpenOrCreate keeps an existing file's length, so truncating first stops old trailing
            ' bytes from surviving after a shorter output.
            fsout.SetLength(0)

            ' Leggi dal lato del "chiaro" e scrivi dal lato del "cifrato"
            Dim BytesMax As Int64 = fsin.Length

            ' Istanzia il provider del stream dati encription
            Dim idea As DESCryptoServiceProvider = New DESCryptoServiceProvider

            ' In Write mode the CryptoStream encrypts whatever is written to it and passes the
            ' ciphertext on to fsout.
            crStream = New CryptoStream(fsout, idea.CreateEncryptor(TheKey, Vector), CryptoStreamMode.Write)

            Dim BytesRead As Integer

            ' Scrive i byte sullo stream dati crip
            While i < BytesMax

                ' Legge 1-4096 (blockSize alla volta)
                BytesRead = fsin.Read(bytes, 0, 4096)

                crStream.Write(bytes, 0, BytesRead)
                ' Dividing by BlockSize and multiplying back cancel out, so i advances by the
                ' number of bytes just read.
                i = Convert.ToInt32((i + (BytesRead / CType(idea.BlockSize, Double)) * idea.BlockSize))
            End While

            ' Scrive 1-7 byte += fsin.Length, e completa tutto il buffer
            crStream.FlushFinalBlock()

            ' sostituzione del file finale sul principale con l'originale
            crStream.Close()
            fsin.Close()
            fsout.Close()

            ' The streams are closed first, because Delete and Move fail on files this process
            ' still holds open.
            System.IO.File.Delete(inName)
            System.IO.File.Move(outName, inName)

        Catch ex As Exception

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Decripta il file.
    ''' </summary>
    ''' <param name="inName">file da decriptare</param>
    Shared Function Decrypt(ByVal inName As String) As API.XmlLineInfoDocument

        Dim fsin As FileStream = Nothing
        Dim cstream As CryptoStream = Nothing
        Try

            ' Rebuilds the same key as Encrypt, decrypts the whole file into memory and parses the
            ' plaintext as XML; the file on disk is left unchanged.
            CreateKey()

            Dim bytes As Byte()
            ReDim bytes(4096)

            Dim i As Int64 = 8

            Dim BytesRead As Integer

            ' Apre il file di input
            fsin = New FileStream(inName, FileMode.Open, FileAccess.Read)

            Dim fsout As System.IO.MemoryStream
            ' Prepara uno stream di memoria per contenere i dati decriptati
            ' Non serve aprirlo pechè decripteremo a blocchi all'interno
            fsout = New System.IO.MemoryStream

            ' Prepare a memory stream to hold the data.            
            fsout.SetLength(0)

            ' Read from the "encrypted" side, and write to the "plain" side.        
            Dim bytesMax As Int64 = fsin.Length

            ' Provider della teionozzazione del flusso dati decrip
            Dim idea As New DESCryptoServiceProvider

            ' Istanzia il provider del stream dati encription
            cstream = New CryptoStream(fsout, idea.CreateDecryptor(TheKey, Vector), CryptoStreamMode.Write)

            ' Scrive del flusso dati cifrato 
            ' Legge lo stream cifrato dando 4096 bytes alla volta
            While i < bytesMax

                ' Ciphertext goes to the decryptor in chunks of up to 4096 bytes, and each chunk
                ' is written to fsout as plaintext.
                BytesRead = fsin.Read(bytes, 0, 4096)

                cstream.Write(bytes, 0, BytesRead)
                i = Convert.ToInt32(i + (BytesRead / CType(idea.BlockSize, Double)) * idea.BlockSize)
                Console.WriteLine("Processed {0} bytes, {1} bytes total", BytesRead, i)
            End While            ' Scrive 1-7 byte += fsin.Length, completa tutto il buffer

            ' Processes the last block and removes the provider's default PKCS7 padding; a wrong
            ' key usually makes this throw a CryptographicException.
            cstream.FlushFinalBlock()

            Dim encoding As System.Text.UTF8Encoding
            encoding = New System.Text.UTF8Encoding

            Dim cont As String
            cont = encoding.GetString(fsout.ToArray())

            ' The text is cut to start at its first "<", which drops anything before the XML, such
            ' as a byte-order mark that GetString keeps.
            If Not cont.StartsWith(">") Then
                cont = cont.Substring(cont.IndexOf("<"))
            End If

            ' codice per creare l'xmldocument
            Dim doc As New API.XmlLineInfoDocument(inName)
            ' With no resolver, external DTDs and entities referenced by the decrypted XML are not
            ' fetched while InnerXml is parsed.
            doc.XmlResolver = Nothing
            doc.InnerXml = cont

            Return doc

        Catch ex As Exception
            Throw ex
        Finally
            ' Closing the CryptoStream also closes the memory stream under it; by this point the
            ' document has already been built from its contents.
            If cstream IsNot Nothing Then
                cstream.Close()
            End If
            If fsin IsNot Nothing Then
                fsin.Close()
            End If
        End Try

    End Function
#End Region

#Region " Metodi privati "
    ''' <summary>
    ''' Converts pairs of hex digits to bytes, e.g. "0A1F" gives {10, 31}; the string is expected to
    ''' have an even length, and a pair that is not hex raises a FormatException.
    ''' </summary>
    Protected Shared Function HexStringToByte(ByVal hexString As String) As Byte()
        Try
            Dim returnBytes As Byte()
            Dim nLength As Integer
            nLength = CType(hexString.Length / 2, Integer)
            ReDim returnBytes(nLength - 1)
            For i As Integer = 0 To nLength - 1
                returnBytes(i) = Convert.ToByte(hexString.Substring(i * 2, 2), 16)
            Next
            Return returnBytes
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds "dd.MM.yyyy HH:mm:ss|TAG   |message", with each tag padded to six characters so the
    ''' message column lines up; None adds no tag. Seconds since Initialize and since the previous
    ''' timed message are inserted only when time is True, and reading Gap there moves the Gap
    ''' clock.
    ''' </summary>
    Private Shared Function FormatMessage(ByVal Message As String, ByVal severity As logSeverity, Optional ByVal time As Boolean = False) As String
        Dim strOut As String = String.Empty

        If time Then
            Dim sElapsed As String
            Dim sGap As String

            ' Example: an Elapsed of 12345 ms prints as "12.3" and is then padded to six
            ' characters.
            sElapsed = String.Format("{0:0.0}", Elapsed / 1000)
            sGap = String.Format("{0:0.0}", Gap / 1000)

            strOut = DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & "|" & sElapsed.PadRight(6) & "|" & sGap.PadRight(6) & "|"
        Else
            strOut = DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & "|"
        End If


        Select Case severity
            Case logSeverity.Inform
                strOut = strOut & "INFORM|"
            Case logSeverity.Warning
                strOut = strOut & "WARN  |"
            Case logSeverity.Error
                strOut = strOut & "ERROR |"
            Case logSeverity.Stat
                strOut = strOut & "STAT  |"
            Case logSeverity.Debug
                strOut = strOut & "DEBUG |"
            Case logSeverity.Param
                strOut = strOut & "PARAM |"
            Case Else
        End Select

        strOut = strOut & Message

        FormatMessage = strOut
    End Function

    ''' <summary>
    ''' Milliseconds since the last Initialize, measured with Environment.TickCount.
    ''' </summary>
    Private Shared ReadOnly Property Elapsed() As Double
        Get
            Try
                Elapsed = System.Environment.TickCount - m_Start
            Catch
                Elapsed = 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds since the previous read of Gap; each read also resets m_Last, so the second of
    ''' two quick reads gives a value near 0.
    ''' </summary>
    Private Shared ReadOnly Property Gap() As Double
        Get
            Dim G As Double
            Try
                G = System.Environment.TickCount - m_Last

                m_Last = System.Environment.TickCount
                Gap = G
            Catch
                Gap = 0
            End Try
        End Get
    End Property

#End Region

End Class
#End Region
