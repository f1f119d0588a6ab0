Imports System.Reflection
Imports System.IO

Namespace API

''' <summary>
''' This class name hides System.Reflection.Assembly inside this namespace, so the framework type is
''' always written in full.
''' </summary>
Public Class Assembly

#Region "Private Members"
    ''' <summary>
    ''' Keyed by the name exactly as passed. Only successful loads are stored, so a name that failed
    ''' is tried again on every call.
    ''' </summary>
    Private Shared m_assemblyLoaded As Hashtable = New Hashtable
#End Region

#Region "Public Members"
    ''' <summary>
    ''' LoadFrom searches these folders in order. Each entry is joined to the name with "\" and
    ''' ".dll" is appended.
    ''' </summary>
    Public Shared AssemblyFolders As ArrayList = New ArrayList
#End Region

#Region "public methods"
    Public Shared Function GetAssembly(ByVal assemblyName As String) As System.Reflection.Assembly
        Dim pAssembly As System.Reflection.Assembly = Nothing

        Try
            If assemblyName = String.Empty Then
                Return Nothing
            End If

            pAssembly = CType(m_assemblyLoaded.Item(assemblyName), System.Reflection.Assembly)

            If pAssembly Is Nothing Then
                'Tente 10 fois de charger le Binaire mais deux methodes differentes sont tentes par cycle 
                'pour eviter certains problemes de chargement qui rendent l'application lente 
                '(qui apparemment depense beaucoup de temps dans la fonction originale de Load (au premier appel de Load))
                For i As Integer = 0 To 9
                    Try
                        ' LoadWithPartialName is tried only when Load throws. The loop exits at
                        ' the first non-Nothing result.
                        pAssembly = System.Reflection.Assembly.Load(assemblyName)
                    Catch
                        pAssembly = System.Reflection.Assembly.LoadWithPartialName(assemblyName)
                    End Try

                    'sortie de la boucle si plus precis trouve 
                    If Not pAssembly Is Nothing Then Exit For
                Next

                ' The folders are searched only after all ten cycles fail.
                If pAssembly Is Nothing Then pAssembly = LoadFrom(assemblyName)

                If Not pAssembly Is Nothing Then
                    m_assemblyLoaded.Item(assemblyName) = pAssembly
                End If
            End If

            Return pAssembly
        Catch exApp As AppException
            Throw exApp
        Catch exc As Exception
            ' Other errors are wrapped with an empty message, so GetMsg shows them under the
            ' generic heading.
            Throw New AppException(exc)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first assembly that loads from AssemblyFolders, ignoring each failure. With no
    ''' folders it returns Nothing.
    ''' </summary>
    Public Shared Function LoadFrom(ByVal assemblyName As String) As System.Reflection.Assembly
        Dim AssemblyPath As String
        Dim pAssembly As System.Reflection.Assembly = Nothing
        For Each AssemblyPath In AssemblyFolders
            Try
                If assemblyName = String.Empty Then
                    Return Nothing
                End If
                pAssembly = System.Reflection.Assembly.LoadFrom(AssemblyPath + "\" + assemblyName + ".dll")
                If Not pAssembly Is Nothing Then
                    Exit For
                End If
            Catch exc As Exception
                'Do nothing
            End Try

        Next

        Return pAssembly

    End Function


    Public Shared Function CreateInstance(ByVal AssemblyName As String, ByVal ClassName As String, Optional ByVal args() As Object = Nothing) As Object
        If (AssemblyName = String.Empty And ClassName = String.Empty) Then
            Return Nothing
        End If

        Try
            If AssemblyName = String.Empty Then
                ' Without an assembly name, the class name must be assembly-qualified unless the
                ' type is in this assembly or mscorlib. A type that is not found reaches Activator
                ' as Nothing and comes back as an AppException.
                Return Activator.CreateInstance(Type.GetType(ClassName), args)
            Else
                Dim AssemblyExported As System.Reflection.Assembly = GetAssembly(AssemblyName)

                If AssemblyExported Is Nothing Then
                    Throw New AppException("Impossible de créer l'instance suivante: " & AssemblyName)
                End If

                ' The class name is matched ignoring case. An unknown class returns Nothing rather
                ' than throwing.
                Return AssemblyExported.CreateInstance(ClassName, True, _
                                                       Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing)
            End If

        Catch exApp As AppException
            Throw exApp
        Catch exc As Exception
            Throw New AppException(exc)
        End Try
    End Function

    ''' <summary>
    ''' Never throws; any failure returns Nothing. It calls Assembly.Load directly and uses neither
    ''' the cache nor AssemblyFolders.
    ''' </summary>
    Public Shared Function [GetType](ByVal AssemblyName As String, ByVal ClassName As String) As Type
        Dim typ As Type

        Try
            If AssemblyName = String.Empty Then
                typ = Type.GetType(ClassName)    ' we check if the type is really loaded (in case loaded in distinct domains)
            Else
                Dim pAssembly As System.Reflection.Assembly

                Try
                    pAssembly = System.Reflection.Assembly.Load(AssemblyName)
                Catch
                    Return Nothing
                End Try
                typ = pAssembly.GetType(ClassName)
            End If
        Catch
            Return Nothing
        End Try

        Return typ
    End Function

    ' This method give the fullPath to a link which start by ..
    ' rootURI is the file URI where there is the link (XML File for example)
    ' RelativeFileName is the link in the file (should be absolute)
    ' If the parameters are not correct then RelativeFileName is given
    Public Shared Function GetFullPathByURI(ByVal rootURI As Uri, _
                                            ByVal RelativeFileName As String) As String
        Dim iLevel As Integer
        Dim iLevelMin As Integer
        Dim sPath As String

        If rootURI Is Nothing OrElse RelativeFileName = String.Empty Then Return RelativeFileName

        Try
            ' This is the index of the last folder segment. For segments "/", "C:/", "app/",
            ' "forms/", "main.xml" it starts at 3. The link "../model/line.svg" lowers it to 2, so
            ' "/", "C:/" and "app/" are appended before "model/line.svg".
            iLevelMin = rootURI.Segments.Length - 2

            ' exemple of link : "../model/line.svg" 
            ' we delete "../" at the beginning of the link and we decrement the level in URI
            Do Until Not RelativeFileName.StartsWith("../")
                RelativeFileName = RelativeFileName.Substring(3)
                iLevelMin -= 1
            Loop
            sPath = rootURI.GetLeftPart(System.UriPartial.Authority)

            ' we take the path to the beginning of the link
            For iLevel = 0 To iLevelMin
                sPath += rootURI.Segments(iLevel)
            Next
            If sPath.StartsWith("/") Then
                sPath = sPath.Substring(1)
            End If
            ' Only %20 is decoded; other escapes stay as they are.
            sPath = sPath.Replace("%20", " ")

            ' we add the beginning of the path to the beginning of the link
            If rootURI.IsFile Then Return New Uri(sPath + RelativeFileName).LocalPath
            Return sPath + RelativeFileName
        Catch
            Return RelativeFileName
        End Try
    End Function

    Public Shared Function GetPath(ByVal root As String, _
                                   ByVal RelativeFileName As String) As String
        Dim index As Integer

        If root = String.Empty Then Return RelativeFileName

        Try
            ' Cuts a trailing file name, so "C:\app\forms\main.xml" becomes "C:\app\forms\". Each
            ' "..\" then moves index back one "\", so "..\model\a.svg" gives "C:\app\model\a.svg".
            ' A root with no "\" yields an empty prefix.
            index = root.LastIndexOf("\")
            If index <> root.Length - 1 Then
                root = root.Substring(0, index + 1)
            End If

            If RelativeFileName.StartsWith(".\") OrElse RelativeFileName.StartsWith("./") Then
                RelativeFileName = RelativeFileName.Substring(2, RelativeFileName.Length - 2)
            End If
            While RelativeFileName.StartsWith("..\") OrElse RelativeFileName.StartsWith("../")
                RelativeFileName = RelativeFileName.Substring(3)
                index = root.LastIndexOf("\", index - 1)
            End While

            Return root.Substring(0, index + 1) + RelativeFileName
        Catch exc As Exception
            Return RelativeFileName
        End Try
    End Function

#End Region

End Class

End Namespace
