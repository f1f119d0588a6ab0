' Fills a row's column with a value read from the Windows registry, using the root, subkey path
' and value name given as attributes of the XML element. Create stores these settings with their
' defaults in the attribute table, and SetValue reads them back through Attribute, so Create must
' run first. Unless update_if_not_null is set, SetValue only overwrites a column that looks empty.
' When the subkey cannot be opened, it writes an empty string.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Data
Imports Microsoft.Win32

Namespace Data
    Public Class ValueFromRegistry
        Implements IValueGenerator
        ' Ex: <Value name="code_ue" type="ValueFromRegistry" on_update_only="1" registry_path="SOFTWARE\WELVOTO\TOPOFORMS\JALTERIA" registry_key="05_code_ue"/>

        ' Variables
        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        Protected m_pAttributes As Collections.Hashtable = New Collections.Hashtable

        '----------
        '-- Create
        '----------
        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            ' Parent and xml node
            m_pParent = Parent
            m_pxmlElement = XMLElement

            '-- Read general Values settings
            ' Default
            With New Welvoto.Topoforms.Engine.API.XML(XMLElement)
                .SetAttribute(m_pAttributes, "registry_root", String.Empty, "string")
                .SetAttribute(m_pAttributes, "registry_path", String.Empty, "string")
                .SetAttribute(m_pAttributes, "registry_key", String.Empty, "string")

                .SetAttribute(m_pAttributes, "on_update_only", True, "boolean")
                ' update_if_not_null defaults to False, so by default a column already holding a
                ' real value is left alone.
                .SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")
            End With
        End Sub
        '-----------
        '-- Destroy
        '-----------
        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
            ' Do nothing
        End Sub

        '------------
        '-- Identifier
        '------------
        ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Return the Values identifier 
                If m_pAttributes.Contains("identifier") Then
                    Return m_pAttributes("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property
        '------------
        '-- Attribute
        '------------
        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If m_pAttributes.Contains(Name) Then
                        Return m_pAttributes.Item(Name)
                    Else
                        Return [default]
                    End If
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        '--------------
        '-- Workspace
        '--------------
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Return the current workspace if function
                ' is called from a dataobject 
                ' Otherwise return nothing, it can happen
                If (m_pParent Is Nothing OrElse Not TypeOf (m_pParent) Is IDataObject) Then
                    Return Nothing
                Else
                    Return CType(m_pParent, IDataObject).Workspace
                End If
            End Get
        End Property

        Public Sub SetValue( _
            ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, _
            ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub

            Dim fire As Boolean
            ' fire is True for DBNull, for "0", or for text that trims to nothing, such as "  ".
            ' OrElse stops at the DBNull test, so CStr never sees DBNull, which it cannot convert.
            fire = TypeOf row.Item(column.ColumnName) Is DBNull OrElse row.Item(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(CStr(row.Item(column.ColumnName))))

            ' Example: a column holding "ABC" gives fire False; with update_if_not_null False the
            ' sub exits and "ABC" stays.
            If Not fire AndAlso Not CBool(Attribute("update_if_not_null")) Then
                Exit Sub
            End If

            Dim pKey As RegistryKey
            Dim pRoot As RegistryKey = Nothing

            ' An empty or "CurrentUser" root selects HKEY_CURRENT_USER and "LocalMachine" selects
            ' HKEY_LOCAL_MACHINE. Any other text leaves pRoot Nothing.
            If Attribute("registry_root") = "CurrentUser" Or Attribute("registry_root") = String.Empty Then
                pRoot = Registry.CurrentUser
            ElseIf Attribute("registry_root") = "LocalMachine" Then
                pRoot = Registry.LocalMachine
            End If

            ' Without registry_path the application's own key is read. An unknown root reads no key.
            If pRoot Is Nothing Then
                pKey = Nothing
            ElseIf Attribute("registry_path") = String.Empty Then
                pKey = pRoot.OpenSubKey("SOFTWARE\WELVOTO\TOPOFORMS\APPLICATION")
            Else
                ' OpenSubKey opens the key read-only and returns Nothing when the subkey does not
                ' exist.
                pKey = pRoot.OpenSubKey(Attribute("registry_path"))
            End If

            If pKey Is Nothing Then
                ' A missing root or subkey still writes an empty string, replacing whatever the
                ' column held.
                row.Item(column.ColumnName) = ""
            Else
                ' GetValue falls back to an empty string when the named value is absent from the
                ' key.
                row.Item(column.ColumnName) = pKey.GetValue(Attribute("registry_key"), "")
                ' Only the opened subkey is closed here; the shared root keys from Registry stay
                ' open.
                pKey.Close()
            End If
            ' This is logged at Debug severity after the write, so the trace shows what the row
            ' now holds.
            App.Trace("Value from registry generated: " & row.Item(column.ColumnName), App.logSeverity.Debug)
        End Sub

    End Class
End Namespace
