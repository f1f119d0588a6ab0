' Fills a column from a Windows registry value chosen by root, subkey path and value name from the
' definition. Unlike the other generators, it overwrites the column on every call. It writes an
' empty string when the key or value cannot be found, and traces the result.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API
Imports Microsoft.Win32

Public Class ValueFromRegistry : Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As New Hashtable

#Region "IValueGenerator Members"

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent : m_pxmlElement = XMLElement
        Dim xElement As New XML(XMLElement)
        xElement.SetAttribute(m_pAttributes, "registry_root", String.Empty, "string")
        xElement.SetAttribute(m_pAttributes, "registry_path", String.Empty, "string")
        xElement.SetAttribute(m_pAttributes, "registry_key", String.Empty, "string")
        ' on_update_only defaults to True here, while the other generators default it to False.
        xElement.SetAttribute(m_pAttributes, "on_update_only", True, "boolean")
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            Return If(m_pAttributes.Contains("identifier"), m_pAttributes("identifier"), If(m_pAttributes.Contains("name"), m_pAttributes("name"), m_pxmlElement.Name))
        End Get
    End Property
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            Return If(m_pParent Is Nothing OrElse TypeOf m_pParent Is IDataObject = False, Nothing, DirectCast(m_pParent, IDataObject).Workspace)
        End Get
    End Property
    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        If column Is Nothing OrElse row Is Nothing Then Exit Sub
        Dim reg, regRoot As RegistryKey : regRoot = Nothing
        ' An empty root means CurrentUser, and LocalMachine is the only other accepted name. Any
        ' other text leaves no root, so the column ends up as an empty string.
        If Me.Attribute("registry_root") = "CurrentUser" Or Me.Attribute("registry_root") = String.Empty Then
            regRoot = Registry.CurrentUser
        ElseIf Me.Attribute("registry_root") = "LocalMachine" Then
            regRoot = Registry.LocalMachine
        End If
        If regRoot Is Nothing Then
            reg = Nothing
        ElseIf Me.Attribute("registry_path") = String.Empty Then
            ' With no path given, the built-in application subkey under the chosen root is read.
            reg = regRoot.OpenSubKey("SOFTWARE\WELVOTO\TOPOFORMS\APPLICATION")
        Else
            ' OpenSubKey opens the key read-only and returns Nothing for a missing subkey, which
            ' the next check turns into an empty value.
            reg = regRoot.OpenSubKey(Me.Attribute("registry_path"))
        End If
        If reg Is Nothing Then
            row(column.ColumnName) = ""
        Else
            ' A missing value name yields the empty-string default rather than an exception, and
            ' the key is closed right after reading.
            row(column.ColumnName) = reg.GetValue(Me.Attribute("registry_key"), "")
            reg.Close()
        End If
        App.Trace(CStr("Value from registry generated: " & row(column.ColumnName)), App.logSeverity.Inform)
    End Sub

#End Region

End Class
