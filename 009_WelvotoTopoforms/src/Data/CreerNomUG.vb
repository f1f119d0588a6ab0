' Builds a unit name of the form UG_<manager code>_<type code>_<counter> for one column of a row.
' The next number comes from a counter kept in a matching row of a separate type table. Create
' copies the table and column names from the generator's XML element into the attribute hashtable
' and only traces missing ones. SetValue, run later for each row, checks the same names again and
' throws if one is missing. It finds the type row by the row's type code and the current manager
' code, then writes the name and advances and stores that row's counter, so each call that names a
' row uses up one number.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.IO
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices

Namespace Data
Public Class CreerNomUG
    Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Private Variables"
    ''' <summary>
    ''' Object that owns this generator; Workspace uses it only when it is an IDataObject.
    ''' </summary>
    Protected m_pParent As Welvoto.Topoforms.Engine.IObject
    ''' <summary>
    ''' XML element given to Create; Identifier falls back to its tag name, and the AppExceptions
    ''' raised in SetValue carry it.
    ''' </summary>
    Protected m_pxmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Settings read from the XML element, keyed by attribute name; Create fills it and Attribute,
    ''' Identifier and SetValue read it.
    ''' </summary>
    Protected m_pAttributes As New System.Collections.Hashtable()

#End Region

#Region "Implementation of IValueGenerator"

    Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
        Me.m_pParent = Parent
        Me.m_pxmlElement = XMLElement

        Dim xmlProps As XML = New XML(XMLElement)

        xmlProps.SetAttribute(Me.m_pAttributes, "on_update_only", False, "boolean")
        xmlProps.SetAttribute(Me.m_pAttributes, "update_on_load", False, "boolean")
        xmlProps.SetAttribute(Me.m_pAttributes, "ug_codetype_column_name", String.Empty, "empty")
        ' A missing name is only traced here, so Create still completes; SetValue throws for the
        ' same setting when it reaches it.
        If m_pAttributes("ug_codetype_column_name") = String.Empty Then
            App.Trace(modGlobalJALTERIA.ResMan.GetString("ERR_TYPE_COLUMNNAME"), App.logSeverity.[Error], , XMLElement)
        End If
        xmlProps.SetAttribute(Me.m_pAttributes, "ug_codegest_column_name", String.Empty, "empty")
        If m_pAttributes("ug_codegest_column_name") = String.Empty Then
            App.Trace(modGlobalJALTERIA.ResMan.GetString("ERR_CODEGEST_COLUMNNAME"), App.logSeverity.[Error], , XMLElement)
        End If
        xmlProps.SetAttribute(Me.m_pAttributes, "typeug_table_name", String.Empty, "empty")
        If m_pAttributes("typeug_table_name") = String.Empty Then
            App.Trace(modGlobalJALTERIA.ResMan.GetString("ERR_TYPEUG_TABLENAME"), App.logSeverity.[Error], , XMLElement)
        End If
        xmlProps.SetAttribute(Me.m_pAttributes, "typeug_code_column_name", String.Empty, "empty")
        If m_pAttributes("typeug_code_column_name") = String.Empty Then
            App.Trace(modGlobalJALTERIA.ResMan.GetString("ERR_CODE_COLUMNNAME"), App.logSeverity.[Error], , XMLElement)
        End If
        xmlProps.SetAttribute(Me.m_pAttributes, "typeug_codetype_column_name", String.Empty, "empty")
        If m_pAttributes("typeug_codetype_column_name") = String.Empty Then
            App.Trace(modGlobalJALTERIA.ResMan.GetString("ERR_CODETYPE_COLUMNNAME"), App.logSeverity.[Error], , XMLElement)
        End If

    End Sub

    Public Sub Destroy() Implements IValueGenerator.Destroy

    End Sub

    ''' <summary>
    ''' Prefers an identifier setting, then a name setting, then the XML element's tag name.
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return CStr(m_pAttributes("identifier"))
            End If
            If m_pAttributes.Contains("name") Then
                Return CStr(m_pAttributes("name"))
            End If
            Return m_pxmlElement.Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the default both when the key is absent and when the lookup raises, so callers get
    ''' no exception from it.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                End If
                Return m_pAttributes(Name)
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements IValueGenerator.Workspace
        Get
            ' Nothing when there is no parent or the parent is not an IDataObject, so callers must
            ' test for Nothing.
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then
                Return Nothing
            End If
            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property

#End Region

#Region "Implementation of IParentValueGenerator"
    Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements IValueGenerator.SetValue
        Dim pcursor As ICursor = Nothing
        ' A call without a column does nothing, and one without a row returns at once.
        If Not column Is Nothing Then
            If row Is Nothing Then
                Exit Sub
            End If
            Try
                Dim pTable As Welvoto.Topoforms.Engine.Data.ITable = row.Table

                'Récupération de la cle du geos
                Dim codeGest As String

                'Récupere l'id de la famille cree
                Dim codeTypeValue As String = CStr(m_pAttributes("ug_codetype_column_name"))
                If codeTypeValue = String.Empty Then
                    Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_TYPE_COLUMNNAME"), Me.m_pxmlElement)
                End If

                ' Only the type column and, below, the manager column are checked against the
                ' row's table; the code and type-code column names are used in the type table
                ' without any check.
                If pTable.Column(codeTypeValue) Is Nothing Then
                    Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), Me.m_pxmlElement)
                End If
                ' A row with no type code is left unchanged: no name is written and no counter is
                ' used.
                If Not TypeOf row.Item(codeTypeValue) Is DBNull Then

                    Dim codeGestValue As String = CStr(m_pAttributes("ug_codegest_column_name"))
                    If codeGestValue = String.Empty Then
                        Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_CODEGEST_COLUMNNAME"), Me.m_pxmlElement)
                    End If
                    ' This column name is checked in the row's table but is also used as a filter
                    ' column on the type table below, so the where clause needs it in both tables.
                    If pTable.Column(codeGestValue) Is Nothing Then
                        Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_COLUMNVALUE_NAME_").Replace("%0", column.ColumnName), Me.m_pxmlElement)
                    End If
                    'TABLE à parcourir
                    Dim typeUGTable As String = CStr(m_pAttributes("typeug_table_name"))
                    If typeUGTable = String.Empty Then
                        Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_TYPEUG_TABLENAME"), Me.m_pxmlElement)
                    End If
                    If pTable.Workspace.Dataset("").Tables(typeUGTable) Is Nothing Then
                        Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", column.ColumnName), Me.m_pxmlElement)
                    End If
                    'Colonne à parcourir
                    Dim codeValue As String = CStr(m_pAttributes("typeug_code_column_name"))
                    If codeValue = String.Empty Then
                        Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_CODE_COLUMNNAME"), Me.m_pxmlElement)
                    End If
                    Dim codeTypeType As String = CStr(m_pAttributes("typeug_codetype_column_name"))
                    If codeTypeType = String.Empty Then
                        Throw New AppException(modGlobalJALTERIA.ResMan.GetString("ERR_CODETYPE_COLUMNNAME"), Me.m_pxmlElement)
                    End If

                    'Calculer la clause where pour retrouver l'enregistrement de la famille
                    codeGest = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()
                    ' Single quotes inside either value are doubled so they stay inside the SQL
                    ' string literals; for type code FOR and manager code G1 the clause reads
                    ' <type-code column>='FOR' AND <manager column>='G1'.
                    Dim where As String = codeTypeType & "='" & Replace(CStr(row.Item(codeTypeValue)), "'", "''") & "' AND " & codeGestValue & "='" & Replace(codeGest, "'", "''") & "'"

                    Dim modeleDetude As Welvoto.Topoforms.Engine.ESRI.Data.ITable = CType(pTable.Workspace.Dataset("").Tables(typeUGTable), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                    Dim rows() As Welvoto.Topoforms.Engine.Data.IRow = modeleDetude.Select(where)
                    ' No match means the type table holds no counter for this type and manager;
                    ' when several rows match, only the first is read and advanced.
                    If rows Is Nothing OrElse rows.Length = 0 Then
                        Throw New AppException("Erreur dans la définion des types d'UG pour le gestionnaire " & codeGest)
                    End If
                    ' A name is produced only when the column is empty or does not already carry
                    ' the type code just before its counter. Running again on an already named row
                    ' does not use up another counter value.
                    If TypeOf row.Item(column.ColumnName) Is DBNull OrElse (Not TypeOf row.Item(column.ColumnName) Is DBNull And Not CStr(row.Item(column.ColumnName)).Substring(0, Math.Max(0, CStr(row.Item(column.ColumnName)).LastIndexOf("_"))).EndsWith("_" & CStr(rows(0).Item(codeTypeType)))) Then
                        'Incrementer la valeu du compteur
                        Dim counter As Long = CLng(rows(0).Item(codeValue))
                        ' The name takes the value read before the increment: a stored counter of
                        ' 7 gives the suffix 0007 and leaves 8 in the type row; Format pads to at
                        ' least four digits, so 12345 stays 12345.
                        rows(0).Item(codeValue) = counter + 1
                        ' The type row is marked dirty and stored, so the advanced counter is saved
                        ' with the edit. Otherwise the next unit would get the same number.
                        rows(0).Dirty = True
                        rows(0).Update()
                        'Déclarer le code pour de l'entité
                        row.Item(column.ColumnName) = "UG_" & codeGest & "_" & rows(0).Item(codeTypeType) & "_" & Format(counter, "0000")
                        ' With manager G1, type FOR and counter 7 the column now holds
                        ' UG_G1_FOR_0007; on a later call the text before the last underscore,
                        ' UG_G1_FOR, ends with _FOR, so the row keeps its name until its type code
                        ' changes.
                        row.Dirty = True
                    End If
                End If

            Catch ex As AppException
                ' AppExceptions raised above pass through; any other failure, such as a failed
                ' conversion or a failed store of the type row, is wrapped with the column name
                ' and the XML element.
                Throw ex
            Catch ex As Exception
                Throw New AppException(ex, modGlobalJALTERIA.ResMan.GetString("ERR_PARENTVALUE_GENERATE_").Replace("%0", column.ColumnName), Me.m_pxmlElement)
            Finally
                If Not pcursor Is Nothing Then
                    If Marshal.IsComObject(pcursor) Then Marshal.ReleaseComObject(pcursor)
                End If
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
