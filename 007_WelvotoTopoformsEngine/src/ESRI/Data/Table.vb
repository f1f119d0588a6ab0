' Maps a geodatabase table or feature layer, opened through the workspace's connections, onto the
' engine's in-memory DataTable so that rows can be read, edited and written back. Data comes in
' through Fill, Find, GetRowsFromCursor and the relation hooks, which all end in LoadData;
' LoadData turns each geodatabase row into a DataRow through the column-to-field lookup that
' OpenTable builds. Data goes back out through Update, which copies DataRows into geodatabase rows
' and stores them. Many entry points call OpenTable first, since the lookup and the geodatabase
' table exist only after it succeeds. Object-class events keep rows whose OIDs are listed in
' m_loadedRows in step with edits made elsewhere, and m_fillClauses remembers which queries have
' already run until ClearRows or SetSourceName empties it.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.Data
Imports System.IO
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.Data

    ''' <summary>
    ''' Engine table backed by a geodatabase table. The ITable contract implemented here adds access
    ''' to the geodatabase table, an override for editability, and loading of rows from geodatabase
    ''' rows.
    ''' </summary>
    Public Class Table
        Inherits Engine.Data.Table
        Implements ITable
        ''' <summary>
        ''' Stays Nothing until OpenTable finds a connection that can open SourceName. SetSourceName
        ''' and Destroy reset it to Nothing, and Clone hands the same reference to the copy.
        ''' </summary>
        Protected m_esriTable As Global.ESRI.ArcGIS.Geodatabase.ITable
        ''' <summary>
        ''' Cached by SubTypes only when a subtype field exists. Otherwise it stays Nothing and is
        ''' worked out again on each call.
        ''' </summary>
        Protected m_subTypes As Global.ESRI.ArcGIS.Geodatabase.ISubtypes
        ''' <summary>
        ''' Assigning this WithEvents field in OpenTable attaches OnChangeRow and OnDeleteRow to the
        ''' table's change and delete events, and setting it to Nothing detaches them.
        ''' </summary>
        Protected WithEvents m_objectClassEvents As Global.ESRI.ArcGIS.Geodatabase.IObjectClassEvents_Event
        ''' <summary>
        ''' Entry i holds the geodatabase field index for column i, or -1 when neither the plain nor
        ''' the qualified source name was found. Every load and write-back reads columns through
        ''' this array.
        ''' </summary>
        Protected m_esriFieldIndex() As Integer
        Protected m_bRaiseCreateEvent As Boolean = True
        ''' <summary>
        ''' OIDs of geodatabase rows that this table has loaded as new DataRows or stored through
        ''' Update. OnChangeRow ignores change events for any OID not in this list.
        ''' </summary>
        Protected m_loadedRows As New ArrayList
        ''' <summary>
        ''' NotSet leaves IsEditable to ask the workspace. Editable or NoEditable forces the answer
        ''' without opening the table.
        ''' </summary>
        Protected m_eEditableFromLoad As enumEditableFromLoad = enumEditableFromLoad.NotSet

        ''' <summary>
        ''' Each connection, filter, relation and centroid/polygon setting is read from the XML
        ''' element into m_pAttributes with String.Empty as its fallback, before the base Create
        ''' runs. The row enumerator class name is set after the base call.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
            Dim XMLA As New Engine.API.XML(XMLElement)
            XMLA.SetAttribute(m_pAttributes, "connection_name", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "filter", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "relation_to_locate", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "relation_to_update_on_split", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "centroid_table_name", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "centroid_field_name", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "centroid_ref_field_name", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "polygon_table_name", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "polygon_field_name", String.Empty, "empty")
            XMLA.SetAttribute(m_pAttributes, "polygon_ref_field_name", String.Empty, "empty")
            MyBase.Create(Parent, XMLElement)

            XMLA.SetAttribute(m_pAttributes, "rowenum_class_name", "Welvoto.Topoforms.Engine.ESRI.Data.RowEnum", "empty")
        End Sub

        ''' <summary>
        ''' Releases the COM references held for the event source and the table. Release errors are
        ''' swallowed so that the fields are cleared and the base Destroy always runs.
        ''' </summary>
        Public Overrides Sub Destroy()
            App.Trace("tfDLLXmlESRIDATA-Table-Destroy: " & TableName, App.logSeverity.Inform)

            Try
                'Libérer la table
                If m_esriTable IsNot Nothing Then
                    ' OpenTable sets m_objectClassEvents only when the table supports the event
                    ' interface, so this check matches that condition.
                    If TypeOf m_esriTable Is Global.ESRI.ArcGIS.Geodatabase.IObjectClassEvents_Event Then
                        If Marshal.IsComObject(m_objectClassEvents) Then Marshal.ReleaseComObject(m_objectClassEvents)
                    End If
                    If Marshal.IsComObject(m_esriTable) Then Marshal.ReleaseComObject(m_esriTable)
                End If
            Catch
            End Try
            ' Cleared so that a later OpenTable call opens the table again instead of using a
            ' released object.
            m_esriTable = Nothing
            Try
                ' Setting the WithEvents field to Nothing detaches the handlers. It is wrapped so
                ' that a failure while detaching cannot stop the base Destroy.
                m_objectClassEvents = Nothing
            Catch
            End Try
            MyBase.Destroy()
        End Sub

        ''' <summary>
        ''' The transaction goes through the connection named by the connection_name attribute, the
        ''' same one OpenTable tries first.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property TransactionConnection() As Engine.Data.IConnection
            Get
                Return Workspace.Connection(Attribute("connection_name"))
            End Get
        End Property

        ''' <summary>
        ''' The first "|"-separated token of the name picks the check. "priv|..." checks privileges.
        ''' "columnexist|NAME" checks whether the geodatabase table has that field. A single token
        ''' such as "edit" asks the base status, and for edit, insert, update and delete also
        ''' requires IsEditable. Any other "x|TableName" returns IsEditable of that table in the
        ''' DataSet. Any exception returns the default value.
        ''' </summary>
        Default Public Overloads Overrides ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
            Get
                'check the status (priv status is a special case implemented in workspace and in dataSet)
                Dim privCode() As String
                Dim privilege As Decimal
                Try
                    ' Split always returns at least one element, so the Length test passes for any
                    ' non-null name. A null name throws and falls through to the default.
                    privCode = statusName.Split("|")
                    If privCode.Length > 0 Then
                        Select Case privCode(0).ToLower
                            Case "priv"
                                Dim type As String = String.Empty
                                Dim right As String = String.Empty
                                ' GetStatus_Priv fills type, privilege and right from the tokens.
                                ' When it returns False the Select is left and the property
                                ' returns the default.
                                If Not GetStatus_Priv(privCode, type, privilege, right) Then
                                    Exit Select
                                End If

                                ' Only role checks with right "edit", or object checks with a
                                ' privilege above 1, also require the table to be editable. Every
                                ' other privilege check is answered by the base status alone.
                                If (type = "role" AndAlso right = "edit") OrElse (type = "object" AndAlso privilege > 1) Then
                                    Return (MyBase.Status(statusName, [default]) AndAlso IsEditable)
                                Else
                                    Return MyBase.Status(statusName, [default])
                                End If

                            Case "columnexist"
                                ' The table is not opened here, so before OpenTable has run, or
                                ' when the second token is missing, the resulting exception
                                ' returns the default.
                                Return m_esriTable.FindField(privCode(1)) <> -1

                            Case Else
                                If privCode.Length = 1 Then
                                    If statusName.ToLower = "edit" OrElse statusName.ToLower = "insert" OrElse statusName.ToLower = "update" OrElse statusName.ToLower = "delete" Then
                                        Return MyBase.Status(statusName, [default]) AndAlso IsEditable()
                                    Else
                                        Return MyBase.Status(statusName, [default])
                                    End If
                                Else
                                    ' For example, "edit|Parcels" ignores "edit" and returns
                                    ' Parcels' own IsEditable. If that table is not of this
                                    ' interface type, the cast fails and the default is returned.
                                    Dim tbl As ITable = CType(DataSet.Tables(privCode(1)), ITable)
                                    Return tbl.IsEditable
                                End If
                        End Select
                    End If
                Catch
                    Return [default]
                End Try
                ' Reached when GetStatus_Priv rejects the name.
                Return [default]
            End Get
        End Property

        ''' <summary>
        ''' A forced EditableFromLoad value wins. Otherwise the answer is whether the table's
        ''' workspace is in an edit session, and on a remote database the table's SQL privilege
        ''' value must also be above 1. Any failure, including a table that could not be opened,
        ''' gives False.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property IsEditable() As Boolean
            Get
                Try
                    If EditableFromLoad = enumEditableFromLoad.Editable Then
                        Return True
                    ElseIf EditableFromLoad = enumEditableFromLoad.NoEditable Then
                        Return False
                    Else
                        ' OpenTable may leave m_esriTable as Nothing. The cast below then throws,
                        ' and the catch turns that into False.
                        OpenTable()

                        Dim esriDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset = m_esriTable
                        Dim esriWorkspaceEdit As IWorkspaceEdit = CType(esriDataset.Workspace, IWorkspaceEdit)
                        'check if not a matadataWorkspace
                        Select Case esriDataset.Workspace.Type
                            Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                                Dim sqlPrivilege As ISQLPrivilege = CType(CType(esriDataset.FullName, ITableName), ISQLPrivilege)
                                If sqlPrivilege.SQLPrivileges > 1 And esriWorkspaceEdit.IsBeingEdited Then
                                    Return True
                                Else
                                    Return False
                                End If
                            Case Else
                                Return esriWorkspaceEdit.IsBeingEdited
                        End Select
                    End If
                Catch ae As API.AppException
                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Set by callers that already know whether the loaded data may be edited. The value is
        ''' read only by IsEditable.
        ''' </summary>
        Public Property EditableFromLoad() As enumEditableFromLoad Implements ITable.EditableFromLoad
            Get
                Return m_eEditableFromLoad
            End Get
            Set(ByVal Value As enumEditableFromLoad)
                m_eEditableFromLoad = Value
            End Set
        End Property

        ''' <summary>
        ''' Changing the source throws away the loaded rows, the cached geodatabase table and the
        ''' list of run queries, then reopens the table so that the field lookup is rebuilt against
        ''' the new source. Passing the current name does nothing.
        ''' </summary>
        Public Sub SetSourceName(ByVal sourceName As String) Implements ITable.SetSourceName
            If sourceName <> Me.SourceName Then
                ClearRows()
                Me.SourceName = sourceName
                m_esriTable = Nothing
                m_fillClauses.Clear()
                OpenTable()
            End If
        End Sub

        ''' <summary>
        ''' Opening only connects to the geodatabase table and builds the field lookup. No rows are
        ''' read until a fill or selection runs.
        ''' </summary>
        Public Overrides Sub Open()
            OpenTable()
        End Sub

        ''' <summary>
        ''' Refresh does nothing for this table. Rows are reloaded through Fill and kept current by
        ''' the object-class events.
        ''' </summary>
        Public Overrides Sub Refresh()
            Exit Sub
        End Sub

        ''' <summary>
        ''' Emptying m_fillClauses as well means the next BeforeSelect runs its queries again
        ''' instead of treating them as already loaded.
        ''' </summary>
        Public Overrides Sub ClearRows()
            App.Trace("tfDLLXmlESRIDATA-Table-ClearRows: " & TableName, App.logSeverity.Inform)
            m_deletedRows.Clear()
            ClearChildRows()
            Rows.Clear()
            m_fillClauses.Clear()
        End Sub

        ''' <summary>
        ''' Clears only child tables reached through relations that have a child key constraint.
        ''' Each child's ClearRows in turn clears its own children, so the clearing goes down the
        ''' whole constrained hierarchy.
        ''' </summary>
        Private Sub ClearChildRows()
            Try
                Dim pChildRelation As Engine.Data.Relation
                For Each pChildRelation In ChildRelations
                    If pChildRelation.ChildKeyConstraint IsNot Nothing Then
                        CType(pChildRelation.ChildTable, Engine.Data.ITable).ClearRows()
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Creates an unstored row buffer (OID -1) and loads it without accepting changes. The
        ''' DataRow therefore stays Added until Update stores the buffer and gives it a real OID.
        ''' </summary>
        Public Overrides Function AddNewRow() As Engine.Data.IRow
            App.Trace("tfDLLXmlESRIDATA-Table-AddNewRow: " & TableName, App.logSeverity.Inform)
            'this method must be called only if table is an arcview table.
            OpenTable()

            Try
                'Create the new Esri Row in the Esri table
                If m_esriTable Is Nothing Then Throw New Engine.API.AppException(ResMan.GetString("ERR_ADD_NEWROW_").Replace("%0", TableName) & " Veuillez vérifier si elle existe dans la géodatabase. ")
                ' A row buffer is not written to the geodatabase. It becomes a real row only when
                ' Update calls Store on it.
                Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow = m_esriTable.CreateRowBuffer

                If esriRow Is Nothing Then
                    Throw New Engine.API.AppException(ResMan.GetString("ERR_ADD_NEWROW_").Replace("%0", TableName))
                End If

                'On prescript la valeur null aux colonnes dont l'option ResetTONullOnCreate est à True.
                Dim pRow As Row = LoadData(esriRow, False)
                'La valeur est passée à null lors de l'appel de Table.LoadDataRow() appelé par Esri.Table.LoadData()

                'Synchronise the Esri Geodatabase Row attributes with the DataRow first attributes.
                pRow.AddedInTransaction = True
                If pRow IsNot Nothing Then
                    pRow.SetESRIRow(esriRow)
                End If
                Return pRow
            Catch ae As Engine.API.AppException
                Throw ae
            Catch ex As Exception
                Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ADD_NEWROW_").Replace("%0", TableName))
            End Try
        End Function

        ''' <summary>
        ''' The copy shares the geodatabase table and the same lookup array. GenerateFieldsLookup
        ''' always builds a new array, so rebuilding it in one table does not change the other.
        ''' </summary>
        Public Overrides Function Clone() As Engine.Data.ITable
            Dim newTable As Table = CType(MyBase.Clone, Table)
            newTable.m_esriFieldIndex = m_esriFieldIndex
            newTable.m_esriTable = m_esriTable
            Return newTable
        End Function

        ''' <summary>
        ''' Opens the table on first use. It still returns Nothing when no connection can open
        ''' SourceName.
        ''' </summary>
        Public Overridable ReadOnly Property ESRITable() As Global.ESRI.ArcGIS.Geodatabase.ITable Implements ITable.ESRITable
            Get
                If m_esriTable Is Nothing Then OpenTable()
                Return m_esriTable
            End Get
        End Property

        ''' <summary>
        ''' Works from whatever m_esriTable already holds and does not open it, so before OpenTable
        ''' it returns Nothing. A feature layer is resolved to its feature class and a standalone
        ''' table to its table. The result is kept only when a subtype field name is set.
        ''' </summary>
        Public Overridable ReadOnly Property SubTypes() As Global.ESRI.ArcGIS.Geodatabase.ISubtypes Implements ITable.SubTypes
            Get
                If m_subTypes Is Nothing Then
                    Dim pClass As Global.ESRI.ArcGIS.Geodatabase.ITable
                    Dim pFeatLayer As IFeatureLayer
                    Dim pFeatClass As IFeatureClass
                    Dim pSTLayer As IStandaloneTable
                    Dim pSubTypes As Global.ESRI.ArcGIS.Geodatabase.ISubtypes = Nothing
                    pClass = Me.m_esriTable
                    If TypeOf pClass Is IFeatureLayer Then
                        ' The layer is looked up again by SourceName rather than taken from
                        ' m_esriTable.
                        pFeatLayer = GetLayer(SourceName)
                        pFeatClass = pFeatLayer.FeatureClass
                        pSubTypes = pFeatClass

                    ElseIf TypeOf pClass Is IStandaloneTable Then
                        pSTLayer = pClass
                        pSubTypes = pSTLayer.Table
                    End If
                    If pSubTypes Is Nothing OrElse pSubTypes.SubtypeFieldName = "" Then
                        m_subTypes = Nothing
                    Else
                        m_subTypes = pSubTypes
                    End If
                End If
                Return m_subTypes
            End Get
        End Property

        ''' <summary>
        ''' Finds the loaded DataRow whose OBJECTID column equals the id. For example, 42 gives the
        ''' filter "OBJECTID = 42" and the first match is returned. No match, or any Select error
        ''' such as a missing OBJECTID column, returns Nothing.
        ''' </summary>
        Public Function GetRow(ByVal id As Integer) As IRow Implements ITable.GetRow
            Try
                Dim aRows() As System.Data.DataRow = CType(Me, DataTable).Select("OBJECTID = " & CStr(id))
                If aRows.Length > 0 Then
                    Return aRows(0)
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs a text search through the geodatabase object's find interface and loads each hit as
        ''' a row. A table without that interface, or a search that fails, yields an empty array.
        ''' Constraint checking on the DataSet is turned off while the hits load and restored
        ''' afterwards. On a load error, rows left with errors are logged and removed before the
        ''' exception is rethrown.
        ''' </summary>
        Public Function Find(ByVal search As String, ByVal contains As Boolean, ByVal fields As Object, Optional ByVal maxRow As Integer = -1) As IRow() Implements ITable.Find
            OpenTable()
            If m_esriTable Is Nothing OrElse Not TypeOf m_esriTable Is IFind Then Return New IRow() {}
            ' A lone "*" is passed to the search as an empty string.
            If search = "*" Then search = ""
            Dim findTable As IFind = m_esriTable
            Dim findData As IArray = Nothing
            Try
                findData = findTable.Find(search, contains, fields, Nothing)
            Catch ex As Engine.API.AppException

            Catch
            End Try
            If findData Is Nothing OrElse findData.Count = 0 Then Return New IRow() {}
            'à partir du findArray on cré un dataset
            Dim prevEnforceConstraint As Boolean
            If Not DataSet Is Nothing Then
                prevEnforceConstraint = DataSet.EnableConstraint
                DataSet.EnableConstraint = False
            End If
            Try
                Dim nb As Integer
                ' A maxRow of -1, or one larger than the hit count, loads every hit. For example,
                ' 10 hits with maxRow 3 load only elements 0 to 2.
                If maxRow = -1 Or maxRow > findData.Count Then
                    nb = findData.Count
                Else
                    nb = maxRow
                End If
                Dim pRows(nb - 1) As IRow
                Dim findfeature As IFeatureFindData2
                Dim i As Integer
                For i = 0 To nb - 1
                    ' Each element is treated as find data for a feature, and the feature itself
                    ' is loaded through LoadData with changes accepted.
                    findfeature = findData.Element(i)
                    pRows(i) = LoadData(findfeature.Feature)
                Next
                ' Runs the same after-load step that Fill runs once its rows are in.
                AfterFill()
                If Not DataSet Is Nothing Then DataSet.EnableConstraint = prevEnforceConstraint
                Return pRows
            Catch ex As API.AppException
                Dim er() As DataRow = GetErrors()
                App.TraceRow(er)
                Dim r As Engine.Data.Row
                For Each r In er
                    r.Remove()
                Next
                Throw ex
            Catch ex As Exception
                'raise the error
                Dim er() As DataRow = GetErrors()
                App.TraceRow(er)
                Dim r As Engine.Data.Row
                For Each r In er
                    r.Remove()
                Next
                Throw ex
            Finally
                If Not DataSet Is Nothing Then DataSet.EnableConstraint = prevEnforceConstraint
            End Try
        End Function

        ''' <summary>
        ''' Reads the cursor to its end, growing the result one slot per row and loading each row
        ''' through LoadData. With maxRow 2 and five rows in the cursor, the loop stops after the
        ''' second load. An empty cursor gives an empty array, never Nothing.
        ''' </summary>
        Public Function GetRowsFromCursor(ByVal cursor As ICursor, Optional ByVal maxRow As Integer = -1) As IRow() Implements ITable.GetRowsFromCursor
            Dim aRow As Global.ESRI.ArcGIS.Geodatabase.IRow
            Dim nbRecord As Integer = 0
            Dim aRows() As IRow = Nothing
            aRow = cursor.NextRow
            While Not aRow Is Nothing
                If nbRecord = 0 Then
                    ReDim aRows(nbRecord)
                Else
                    ReDim Preserve aRows(nbRecord)
                End If
                aRows(nbRecord) = LoadData(aRow)
                aRow = cursor.NextRow
                nbRecord += 1
                If maxRow <> -1 And nbRecord >= maxRow Then Exit While
            End While
            If nbRecord = 0 Then Return New IRow() {}
            Return aRows
        End Function

        ''' <summary>
        ''' Handles geodatabase change events for rows this table has loaded. Rows not in
        ''' m_loadedRows are ignored, and so are rows that fail a simple filter of the form
        ''' FIELD=VALUE. For example, the filter STATUS='A' splits into field "STATUS" and value
        ''' "A", and a changed row whose STATUS is "B" is skipped.
        ''' </summary>
        Protected Overridable Sub OnChangeRow(ByVal obj As Global.ESRI.ArcGIS.Geodatabase.IObject) Handles m_objectClassEvents.OnChange
            If obj Is Nothing Then Exit Sub
            If Not TypeOf obj Is Global.ESRI.ArcGIS.Geodatabase.IRow Then Exit Sub
            Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow = obj
            If Not m_loadedRows.Contains(esriRow.OID) Then Exit Sub
            If Me.Attribute("filter") <> String.Empty Then
                Dim pFilter As String() = CStr(Me.Attribute("filter")).Split("=")
                ' Only a filter with exactly one "=" is checked here. Any other filter lets every
                ' loaded row through.
                If pFilter.Length = 2 Then
                    Dim pFieldName As String
                    Dim pValue As String
                    pFieldName = pFilter(0)
                    pValue = pFilter(1).Replace("'", String.Empty)
                    If esriRow.Value(esriRow.Fields.FindField(pFieldName)) <> pValue Then Exit Sub
                End If
            End If
            ' LoadData leaves a row the user has already edited (Dirty) untouched. Otherwise it
            ' overwrites the values without accepting them, and the row is then told that its
            ' geodatabase row changed.
            Dim row As Row = LoadData(esriRow, False)
            row.OnESRIRowChange()
        End Sub

        ''' <summary>
        ''' Mirrors a delete made in the geodatabase. The matching loaded row is removed, and it is
        ''' skipped when already deleted or detached.
        ''' </summary>
        Protected Overridable Sub OnDeleteRow(ByVal obj As Global.ESRI.ArcGIS.Geodatabase.IObject) Handles m_objectClassEvents.OnDelete
            If obj Is Nothing Then Exit Sub
            If Not TypeOf obj Is Global.ESRI.ArcGIS.Geodatabase.IRow Then Exit Sub
            Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow = obj
            Dim row As Row = GetRow(esriRow.OID)
            If row IsNot Nothing AndAlso CType(row, System.Data.DataRow).RowState <> DataRowState.Deleted AndAlso CType(row, System.Data.DataRow).RowState <> DataRowState.Detached Then
                row.Remove()
                ' Accepting the removal takes the row out of the table, so Update will not send
                ' the same delete back to the geodatabase.
                If CType(row, System.Data.DataRow).RowState <> DataRowState.Detached Then CType(row, System.Data.DataRow).AcceptChanges()
                row.OnESRIRowDelete()
            End If
        End Sub

        ''' <summary>
        ''' Grants select, insert, update and delete. Edit is the AND of the last three, which is
        ''' True here, and view follows select.
        ''' </summary>
        Protected Overrides Sub ReadStatus()
            m_pAttributes.Add("status:select", True)
            m_pAttributes.Add("status:insert", True)
            m_pAttributes.Add("status:update", True)
            m_pAttributes.Add("status:delete", True)
            m_pAttributes.Add("status:edit", Attribute("status:insert") And Attribute("status:update") And Attribute("status:delete"))
            m_pAttributes.Add("status:view", Attribute("status:select"))
        End Sub

        ''' <summary>
        ''' Does nothing once the table is open. Otherwise it tries the connection named by
        ''' connection_name; when that name gives no IConnection, it tries each workspace connection
        ''' in enumeration order until one opens SourceName. If none can, m_esriTable stays Nothing
        ''' and the next caller tries again.
        ''' </summary>
        Protected Sub OpenTable()
            If m_esriTable IsNot Nothing Then Exit Sub 'Arcview's table is already loaded
            App.Trace("tfDLLXmlESRIDATA-Table-OpenTable: " & TableName, App.logSeverity.Inform)
            'retrouver la connexion associée à cette table
            Dim pConnection As IConnection = Nothing
            If TypeOf Workspace.Connection(Attribute("connection_name")) Is IConnection Then pConnection = Workspace.Connection(Attribute("connection_name"))
            If pConnection Is Nothing Then
                Workspace.Connections.GetEnumerator.Reset()
                ' The first connection that returns a table wins, and any later connections are
                ' not tried.
                Dim pEnum As IDictionaryEnumerator = Workspace.Connections.GetEnumerator
                While pEnum.MoveNext()
                    If TypeOf pEnum.Value Is IConnection Then
                        pConnection = pEnum.Value
                        m_esriTable = pConnection.OpenTable(SourceName)
                        If m_esriTable IsNot Nothing Then Exit While
                    End If
                End While
            Else
                m_esriTable = pConnection.OpenTable(SourceName)
            End If
            If m_esriTable IsNot Nothing Then
                ' Assigning the WithEvents field attaches the change and delete handlers for this
                ' table.
                If TypeOf m_esriTable Is Global.ESRI.ArcGIS.Geodatabase.IObjectClassEvents_Event Then m_objectClassEvents = m_esriTable
                ' The lookup is built right after opening, so it maps the columns that exist at
                ' that moment.
                GenerateFieldsLookup()
            End If
        End Sub

        ''' <summary>
        ''' For a column whose source name is NAME on source PARCEL, the lookup tries "NAME" and
        ''' then "PARCEL.NAME". When both are missing the entry is -1, and loading and writing skip
        ''' that column. With no columns, the array is left as it was.
        ''' </summary>
        Protected Sub GenerateFieldsLookup()
            If Columns.Count > 0 Then
                'Retrieve FieldsIndex once to cut access to feature properties
                m_esriFieldIndex = Array.CreateInstance(Type.GetType("System.Int32"), Columns.Count)
                For i As Integer = 0 To Columns.Count - 1
                    m_esriFieldIndex(i) = m_esriTable.FindField(CType(Columns(i), Engine.Data.IColumn).SourceColumnName)
                    If m_esriFieldIndex(i) = -1 Then m_esriFieldIndex(i) = m_esriTable.FindField(SourceName & "." & CType(Columns(i), Engine.Data.IColumn).SourceColumnName)
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Loads the child rows of a parent row into this table. A where clause is built from the
        ''' parent's values, pairing the relation's parent and child columns by position, and passed
        ''' to BeforeSelect. For example, child columns PARCEL_ID (Int32) and CODE (String) with
        ''' parent values 7 and O'K give "PARCEL_ID = 7 AND CODE = 'O''K'".
        ''' </summary>
        Protected Overrides Sub BeforeGetChildRows(ByVal pRow As Engine.Data.IRow, ByVal pRelation As Engine.Data.Relation)
            OpenTable()
            If pRow Is Nothing OrElse pRelation Is Nothing Then Exit Sub

            Try
                Dim column As Integer
                Dim w As String
                Dim esriColumnName As String
                Dim c As Engine.Data.IColumn
                Dim value As Object

                w = String.Empty
                column = 0

                'boucler les champs de la relation
                For i As Integer = 0 To pRelation.ChildColumns.Length - 1
                    c = pRelation.ChildColumns(i)
                    esriColumnName = c.ColumnName
                    ' The geodatabase name of the column is used when it differs from the
                    ' DataTable name. Null tests below, however, use ColumnName.
                    If c.SourceColumnName <> c.ColumnName Then esriColumnName = c.SourceColumnName
                    value = pRow(pRelation.ParentColumns(i).ColumnName)
                    'Is the value a string?
                    If value.GetType Is Type.GetType("System.DBNull") Then
                        w = w & c.ColumnName & " Is Null AND "
                        column += 1

                    ElseIf c.DataType Is Type.GetType("System.String") Or c.DataType Is Type.GetType("System.TimeSpan") Or c.DataType Is Type.GetType("System.DateTime") Then
                        'If the datatype is timespan or datetime, then filter by string
                        w = w & esriColumnName & " = '" & Convert.ToString(value).Replace("'", "''") & "' AND "

                    Else
                        ' The invariant culture keeps decimals such as 1.5 from being written as
                        ' 1,5 on machines with a comma decimal separator.
                        w = w & esriColumnName & " = " & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture) & " AND "
                    End If
                Next

                ' Counts the null key values. When every key is null the parent is treated as a
                ' new row and no query runs. Otherwise the trailing " AND " (five characters) is
                ' cut off.
                If column <> pRelation.ChildColumns.Length Then
                    If w <> String.Empty Then
                        w = w.Substring(0, w.Length - 5)
                        BeforeSelect(w)
                    End If
                Else
                    'it's a new row
                End If
            Catch ex As API.AppException
                Throw ex
            Catch ex As Exception
                ' Errors that are not AppExceptions are wrapped with a message saying the child
                ' row search failed.
                Throw New Engine.API.AppException(ex, "Une erreur s'est produite lors de la recherche des lignes enfants.")
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Builds the same child clause as BeforeGetChildRows but queries the geodatabase directly
        ''' instead of loading anything. It returns True as soon as one matching row exists. A
        ''' feature layer is searched through its feature class. All keys null, or any failure,
        ''' returns False.
        ''' </summary>
        Protected Overrides Function BeforeHasChildren(ByVal pRow As Engine.Data.IRow, ByVal pRelation As Engine.Data.Relation) As Boolean
            OpenTable()
            If m_esriTable Is Nothing Then Return False

            Dim pCursor As ICursor = Nothing
            Dim pQueryFilter As IQueryFilter = Nothing

            If pRow IsNot Nothing AndAlso pRelation IsNot Nothing Then
                Try
                    Dim column As Integer
                    Dim w As String
                    Dim esriColumnName As String
                    Dim c As Engine.Data.IColumn
                    Dim value As Object

                    w = String.Empty
                    column = 0

                    'boucler les champs de la relation
                    For i As Integer = 0 To pRelation.ChildColumns.Length - 1 Step +1
                        c = pRelation.ChildColumns(i)
                        esriColumnName = c.ColumnName
                        If c.SourceColumnName <> c.ColumnName Then esriColumnName = c.SourceColumnName
                        value = pRow(pRelation.ParentColumns(i).ColumnName)
                        'Is the value a string?
                        If value.GetType Is Type.GetType("System.DBNull") Then
                            w = w & c.ColumnName & " Is Null AND "
                            column += 1

                        ElseIf c.DataType Is Type.GetType("System.String") Or c.DataType Is Type.GetType("System.TimeSpan") Or c.DataType Is Type.GetType("System.DateTime") Then
                            'If the datatype is timespan or datetime, then filter by string
                            w = w & esriColumnName & " = '" & Convert.ToString(value).Replace("'", "''") & "' AND "

                        Else
                            w = w & esriColumnName & " = " & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture) & " AND "
                        End If
                    Next

                    'the search clause must have minimum column to be processed
                    If column <> pRelation.ChildColumns.Length Then
                        If w <> String.Empty Then
                            w = w.Substring(0, w.Length - 5)
                            pQueryFilter = New QueryFilter
                            pQueryFilter.WhereClause = w
                            Dim pESRITable As Global.ESRI.ArcGIS.Geodatabase.ITable
                            If TypeOf m_esriTable Is IFeatureLayer Then
                                Dim pFeatureLayer As IFeatureLayer = m_esriTable
                                Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass()
                                pESRITable = pFeatureClass
                            Else
                                pESRITable = m_esriTable
                            End If
                            pCursor = pESRITable.Search(pQueryFilter, False)
                            'execute synchrone
                            Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
                            If pCursor IsNot Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                            If pQueryFilter IsNot Nothing AndAlso Marshal.IsComObject(pQueryFilter) Then Marshal.ReleaseComObject(pQueryFilter)
                            If Not esriRow Is Nothing Then Return True
                        End If
                    Else
                        'it's a new row
                    End If
                Catch ae As API.AppException
                    ' Failures are reported through the trace listeners and then treated as "no
                    ' children".
                    Diagnostics.Trace.Assert(False, ae.Message & vbCrLf & ae.StackTrace)
                    Return False
                Catch ex As Exception
                    Diagnostics.Trace.Assert(False, ex.Message & vbCrLf & ex.StackTrace)
                    Return False
                Finally
                    If pCursor IsNot Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                    If pQueryFilter IsNot Nothing AndAlso Marshal.IsComObject(pQueryFilter) Then Marshal.ReleaseComObject(pQueryFilter)
                End Try
            End If
            Return False
        End Function

        ''' <summary>
        ''' The reverse of BeforeGetChildRows: values come from the child row's child columns and
        ''' are matched by position to this table's parent columns. When the OID field name is
        ''' qualified, each column is prefixed with SourceName. For example, with OID field
        ''' PARCEL.OBJECTID and value 7, the clause is "PARCEL.PARCEL_ID = 7".
        ''' </summary>
        Protected Overrides Sub BeforeGetParentRows(ByVal pRow As Engine.Data.Row, ByVal pRelation As Engine.Data.Relation)
            OpenTable()
            If m_esriTable Is Nothing Then Exit Sub
            If pRow IsNot Nothing AndAlso pRelation IsNot Nothing Then
                Dim w As String = String.Empty
                Try
                    Dim column As Integer
                    Dim esriValue As Object
                    Dim esriWhereClause As String
                    Dim esriColumnName As String
                    Dim c As Engine.Data.IColumn

                    column = 0
                    'boucler les champs de la relation
                    esriWhereClause = String.Empty
                    Dim pFields As String() = m_esriTable.OIDFieldName.Split(".")
                    ' Only the presence of a "." in the OID field name is checked. The prefix is
                    ' always SourceName plus a dot.
                    If pFields.Length > 1 Then esriWhereClause = SourceName & "."
                    For i As Integer = 0 To pRelation.ChildColumns.Length - 1 Step +1
                        c = pRelation.ParentColumns(i)
                        esriColumnName = c.ColumnName
                        If c.SourceColumnName <> c.ColumnName Then esriColumnName = c.SourceColumnName
                        esriValue = pRow.Item(pRelation.ChildColumns(i).ColumnName)
                        If esriValue.GetType Is Type.GetType("System.DBNull") Then
                            w = w & esriWhereClause & esriColumnName & " Is Null AND "
                            column += 1
                        ElseIf c.DataType Is Type.GetType("System.String") Or c.DataType Is Type.GetType("System.TimeSpan") Or c.DataType Is Type.GetType("System.DateTime") Then
                            'If the datatype is timespan or datetime, then filter by string
                            w = w & esriWhereClause & esriColumnName & " = '" & Convert.ToString(esriValue).Replace("'", "''") & "' AND "
                        Else
                            w = w & esriWhereClause & esriColumnName & " = " & Convert.ToString(esriValue, Globalization.CultureInfo.InvariantCulture) & " AND "
                        End If
                    Next

                    'the search clause must have minimum column to be processed
                    If column <> pRelation.ChildColumns.Length Then
                        If w <> String.Empty Then
                            w = w.Substring(0, w.Length - 5)
                            BeforeSelect(w)
                        End If
                    Else
                        'it's a new row
                    End If
                Catch ae As API.AppException
                    Throw ae
                Catch ex As Exception
                    ' The error message includes the relation name and the clause built so far, to
                    ' help trace a bad query.
                    Throw New Engine.API.AppException(ex, "Une erreur s'est produite lors de la recherche des lignes parents pour la relation " & pRelation.Name & "." & vbCrLf & "Clause de recherche=" & w)
                Finally
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Runs a fill for a where clause once. The table's "filter" attribute is ANDed on, and the
        ''' resulting clause is kept in m_fillClauses unless "refresh_on_select" is set or the fill
        ''' fails. Repeating a kept clause then does nothing until ClearRows or SetSourceName
        ''' empties the list. Example:
        ''' "ID = 3" with filter "STATUS='A'" becomes "ID = 3 AND STATUS='A'".
        ''' </summary>
        Protected Overrides Sub BeforeSelect(ByVal WhereClause As String)
            Dim queryFilter As IQueryFilter = Nothing
            Try
                OpenTable()
                If Attribute("filter") <> String.Empty Then WhereClause = WhereClause & " AND " & Attribute("filter")
                If m_fillClauses.Contains(WhereClause) Then Exit Sub 'la requête a déjà été executée.
                ' The clause is recorded before Fill runs; a Fill that fails takes it out again.
                If Not Attribute("refresh_on_select", False) Then m_fillClauses.Add(WhereClause)
                ' The fill loads rows with changes accepted, which is Fill's default.
                queryFilter = New QueryFilter
                queryFilter.WhereClause = WhereClause
                Fill(queryFilter)
                If queryFilter IsNot Nothing AndAlso Marshal.IsComObject(queryFilter) Then Marshal.ReleaseComObject(queryFilter)
            Catch ae As Engine.API.AppException
                m_fillClauses.Remove(WhereClause)
                ' Errors are reported and not rethrown, so the relation hooks that call this
                ' method carry on with whatever rows are already loaded.
                Diagnostics.Trace.Assert(False, ae.Message & vbCrLf & ae.StackTrace)
            Catch ex As Exception
                m_fillClauses.Remove(WhereClause)
                Diagnostics.Trace.Assert(False, ex.Message & vbCrLf & ex.StackTrace)
            Finally
                If queryFilter IsNot Nothing AndAlso Marshal.IsComObject(queryFilter) Then Marshal.ReleaseComObject(queryFilter)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a geodatabase row by OID. It first fetches the row by OID and calls Delete on
        ''' it. If that throws, it deletes through a where clause on the OID field.
        ''' </summary>
        Public Function DeleteRow(ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow) As Boolean
            Dim success As Boolean = False
            Try
                App.Trace("tfDLLXmlESRIDATA-Table-DeleteRow: " & TableName & " OID" & esriRow.OID, App.logSeverity.Inform)
                Try
                    ESRITable.GetRow(esriRow.OID).Delete()
                    success = True
                Catch
                    success = False
                End Try

                'Essayer de le supprimer directement sur l'objet ESRI
                If Not success Then
                    Dim queryFilter As New QueryFilter
                    Dim feilds() As String = m_esriTable.OIDFieldName.Split(".")
                    ' A field name without a dot is used as it is. Otherwise the part after the
                    ' first dot is used, so OID 12 in PARCEL.OBJECTID gives "OBJECTID=12".
                    If feilds.Length < 2 Then
                        queryFilter.WhereClause = feilds(0)
                    Else
                        queryFilter.WhereClause = feilds(1)
                    End If
                    queryFilter.WhereClause &= "=" & esriRow.OID.ToString
                    Try
                        Me.ESRITable.DeleteSearchedRows(queryFilter)
                    Catch
                        success = False
                    End Try
                    If queryFilter IsNot Nothing AndAlso Marshal.IsComObject(queryFilter) Then Marshal.ReleaseComObject(queryFilter)
                End If

                'retour
                Return success
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Deletes, in the geodatabase, the rows each constrained child table has marked as
        ''' deleted. Each child first does the same for its own children, so the deepest rows go
        ''' first. The deletes for each child run in one transaction begun and committed through the
        ''' workspace dataset.
        ''' </summary>
        Public Sub DeleteChildRows() Implements ITable.DeleteChildRows
            'toutes les tables connectées au réseau sont dans la collection
            'boucler sur les tables connectées sur cette table
            Dim pChildRelation As Engine.Data.Relation
            Dim i As Integer
            Dim pESRITable As ITable
            Try
                For Each pChildRelation In ChildRelations
                    'si la contrainte est espectée
                    If pChildRelation.ChildKeyConstraint IsNot Nothing Then
                        ' The child DataTable is used through this interface to reach its
                        ' geodatabase table and its list of deleted OIDs.
                        pESRITable = pChildRelation.ChildTable
                        'supprimer d'abord les ième (row is deleted) dans chaque table enfant
                        pESRITable.DeleteChildRows()
                        'supprimer les lignes enfants
                        Workspace.Dataset("").BeginTransaction(pESRITable)
                        ' Goes from the end of the list backwards, because each processed OID is
                        ' removed from it. This keeps the lower indices still to be visited
                        ' unchanged.
                        For i = pESRITable.DeletedRows.Count - 1 To 0 Step -1
                            Dim deletedViaRows As Boolean = False
                            Dim pOID As Integer = pESRITable.DeletedRows.Item(i) 'must be a long
                            Try
                                pESRITable.ESRITable.GetRow(pOID).Delete()
                                deletedViaRows = True
                            Catch
                            End Try
                            ' Uses the same fallback as DeleteRow: a DeleteSearchedRows call on
                            ' the unqualified OID field name.
                            If Not deletedViaRows Then
                                'si la suppression via rows ne marche pas on essaye de supprimer directement sur esriTable
                                Dim queryfilter As New QueryFilter
                                Dim fields() As String = pESRITable.ESRITable.OIDFieldName.Split(".")
                                If fields.Length < 2 Then
                                    queryfilter.WhereClause = fields(0)
                                Else
                                    queryfilter.WhereClause = fields(1)
                                End If
                                queryfilter.WhereClause &= "=" & pOID.ToString
                                pESRITable.ESRITable.DeleteSearchedRows(queryfilter)
                                If queryfilter IsNot Nothing AndAlso Marshal.IsComObject(queryfilter) Then Marshal.ReleaseComObject(queryfilter)
                            End If
                            pESRITable.DeletedRows.Remove(pOID)
                        Next i
                        Workspace.Dataset("").CommitTransaction(pESRITable)
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Copies each mapped column of the DataRow into the geodatabase row. Columns are skipped
        ''' when unmapped (-1), when the index is beyond this row's field count, when the field is
        ''' not editable, or when the field is the geometry field, which keeps the geometry already
        ''' on the geodatabase row.
        ''' </summary>
        Private Sub SynchroniseRow(ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow, ByVal row As IRow)
            If m_esriFieldIndex IsNot Nothing Then
                Dim esriField As IField
                Dim value As Object
                For i As Integer = 0 To m_esriFieldIndex.Length - 1 Step +1
                    If m_esriFieldIndex(i) <> -1 Then
                        If m_esriFieldIndex(i) < esriRow.Fields.FieldCount Then
                            esriField = esriRow.Fields.Field(m_esriFieldIndex(i))
                            'keep geometry in this column visible
                            If esriField.Editable AndAlso esriField.Type <> esriFieldType.esriFieldTypeGeometry Then
                                value = row(Columns(i).ColumnName)
                                ' A DBNull value is written only to a nullable field. For a
                                ' non-nullable field the geodatabase row keeps its current value.
                                If Not TypeOf value Is DBNull OrElse esriField.IsNullable Then
                                    esriRow.Value(m_esriFieldIndex(i)) = value
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes the rows back to the geodatabase before they are accepted: an added or modified
        ''' row is synchronised into its ESRI row (a new buffer when it has none) and stored, which
        ''' gives a new row its OID; a deleted row is deleted by OID. The rows still in the table are then accepted: they
        ''' never go through the table's data adapter. Like a write through that adapter, these writes raise no
        ''' editor events to the application (CancelEvents is on while they run).
        ''' </summary>
        Protected Overrides Function Update(ByVal rows() As Engine.Data.IRow) As Integer
            If rows Is Nothing OrElse rows.Length = 0 Then Return 0
            OpenTable()
            ' The previous setting is saved and put back in the Finally block, so an exception
            ' while storing cannot leave events switched off.
            Dim cancelEvents As Boolean = App.CancelEvents
            App.CancelEvents = True
            Try
                For Each pRow As Row In rows
                    Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow = pRow.ESRIRow
                    Select Case CType(pRow, DataRow).RowState
                        Case DataRowState.Deleted
                            ' A deleted row that was never stored (no geodatabase row, or OID -1)
                            ' has nothing to delete in the geodatabase, and is only accepted
                            ' below.
                            If esriRow IsNot Nothing AndAlso esriRow.OID <> -1 Then DeleteRow(esriRow)
                        Case DataRowState.Added, DataRowState.Modified
                            If esriRow Is Nothing Then esriRow = m_esriTable.CreateRowBuffer
                            SynchroniseRow(esriRow, pRow)
                            ' Store writes the row. For a buffer, this is where it gets a real
                            ' OID.
                            esriRow.Store()
                            ' Recording the OID lets later change events from the geodatabase
                            ' refresh this row.
                            If Not m_loadedRows.Contains(esriRow.OID) Then m_loadedRows.Add(esriRow.OID)
                            ' Pulls back into the DataRow the values the geodatabase set while
                            ' storing, such as the new OID, without accepting. The AcceptChanges
                            ' below then commits them together.
                            ReLoadData(pRow, esriRow, False)
                            pRow.SetESRIRow(esriRow)
                    End Select
                    ' Accepting a Deleted row removes it from the table, while Added and Modified
                    ' rows become Unchanged.
                    If CType(pRow, DataRow).RowState <> DataRowState.Detached Then CType(pRow, DataRow).AcceptChanges()
                Next
            Finally
                App.CancelEvents = cancelEvents
            End Try
            ' Returns the number of rows passed in, not the number actually written to the
            ' geodatabase.
            Return rows.Length
        End Function

        'Populate the dataset with the selected data
        Friend Sub Fill(ByVal queryFilter As IQueryFilter, Optional ByVal acceptChanges As Boolean = True)
            ' Reads every row matching the filter into the table through LoadData, skipping OIDs
            ' in m_deletedRows so that rows deleted locally but not yet written back do not come
            ' back. Nothing happens when the table cannot be opened.
            App.Trace("tfDLLXmlESRIDATA-Table-Fill: " & queryFilter.WhereClause, App.logSeverity.Inform)
            OpenTable()
            If m_esriTable Is Nothing Then Exit Sub

            Dim pCursor As ICursor
            Dim prevEnforceConstraint As Boolean
            Dim pTable As Global.ESRI.ArcGIS.Geodatabase.ITable
            ' A feature layer is searched first. If that gives at least one feature, loading ends
            ' there. If it gives none, the same filter is run again against the layer's feature
            ' class below.
            If TypeOf m_esriTable Is IFeatureLayer Then
                Dim featureLayer As IFeatureLayer = m_esriTable
                Dim absolute As Boolean = False
                Dim pFC As IFeatureCursor = featureLayer.Search(queryFilter, False)
                Dim pF As IFeature = pFC.NextFeature
                While pF IsNot Nothing
                    If Not m_deletedRows.Contains(pF.OID) Then
                        LoadData(pF, acceptChanges)
                    End If
                    pF = pFC.NextFeature
                    ' Set once any feature has been read, so an empty layer search moves on to the
                    ' feature class.
                    absolute = True
                End While
                If pFC IsNot Nothing AndAlso Marshal.IsComObject(pFC) Then Marshal.ReleaseComObject(pFC)
                If absolute Then
                    AfterFill()
                    Exit Sub
                Else
                    Dim pFeatureClass As IFeatureClass = featureLayer.FeatureClass
                    pTable = pFeatureClass
                End If
            Else
                pTable = m_esriTable
            End If

            'cursor is the result table. It contain only rows, ObjectId and vlaue of column used in query
            pCursor = pTable.Search(queryFilter, False)
            ' With no cursor there is nothing to load, and the after-load step is not run.
            If pCursor Is Nothing Then Exit Sub
            If Not DataSet Is Nothing Then
                prevEnforceConstraint = DataSet.EnableConstraint
                ' Constraints are off while rows load, so that rows can arrive in any order. The
                ' previous setting is put back on both success and failure.
                DataSet.EnableConstraint = False
            End If

            Try
                'le curseur rowt retourne les lignes
                Dim esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow
                esriRow = pCursor.NextRow
                While Not esriRow Is Nothing
                    If Not m_deletedRows.Contains(esriRow.OID) Then
                        LoadData(esriRow, acceptChanges)
                    End If
                    esriRow = pCursor.NextRow
                End While
                'release the resources
                If pCursor IsNot Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                AfterFill()
                If Not DataSet Is Nothing Then DataSet.EnableConstraint = prevEnforceConstraint
            Catch ex As API.AppException
                'Raise error an destroy dataset
                Dim er() As DataRow = GetErrors()
                App.TraceRow(er)
                Dim r As Engine.Data.Row
                For Each r In er
                    r.Remove()
                Next
                Throw ex
            Catch ex As Exception
                'Raise error an destroy dataset
                Dim er() As DataRow = GetErrors()
                App.TraceRow(er)
                Dim r As Engine.Data.Row
                For Each r In er
                    r.Remove()
                Next
                Throw ex
            Finally
                If pCursor IsNot Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                If Not DataSet Is Nothing Then DataSet.EnableConstraint = prevEnforceConstraint
            End Try
        End Sub

        ''' <summary>
        ''' Builds a value array for the columns from the geodatabase row. An unstored buffer (OID
        ''' -1) becomes a new DataRow. A stored row either updates the loaded DataRow with the same
        ''' OBJECTID or, when there is none, is added as a new accepted row. The geodatabase row is
        ''' then linked to the DataRow.
        ''' </summary>
        Public Function LoadData(ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow, Optional ByVal acceptChanges As Boolean = True, Optional ByVal fromCreateFeature As Boolean = False) As IRow Implements ITable.LoadData
            'validate the row
            If esriRow Is Nothing Then Return Nothing

            Dim i As Integer
            Dim row As Row
            Dim data(Columns.Count - 1) As Object

            If m_esriFieldIndex IsNot Nothing Then
                Dim esriField As IField
                Dim value As Object
                For i = 0 To m_esriFieldIndex.Length - 1 Step +1
                    If m_esriFieldIndex(i) <> -1 Then
                        If m_esriFieldIndex(i) < esriRow.Fields.FieldCount Then
                            esriField = esriRow.Fields.Field(m_esriFieldIndex(i))
                            ' An OID field is copied only when its value is 0 or more, so a
                            ' buffer's placeholder OID is never loaded into the column.
                            If esriField.Type <> esriFieldType.esriFieldTypeOID OrElse esriRow.Value(m_esriFieldIndex(i)) >= 0 Then
                                value = esriRow.Value(m_esriFieldIndex(i))
                                ' For unstored rows, or rows just created as features, defaults
                                ' fill the gaps. A null value takes the column default when that
                                ' is non-empty, then the field default if the field has one, so
                                ' the field default wins. For example, column default "0" and
                                ' field default 5 give 5. A non-null value is cleared to DBNull
                                ' when the column is flagged ResetTONullOnCreate.
                                If esriRow.OID = -1 Or fromCreateFeature Then
                                    If TypeOf value Is DBNull Then
                                        If Not TypeOf Columns(i).DefaultValue Is DBNull AndAlso Columns(i).DefaultValue.ToString <> String.Empty Then
                                            value = Columns(i).DefaultValue
                                        End If
                                        If Not TypeOf esriField.DefaultValue Is DBNull Then
                                            value = esriField.DefaultValue
                                        End If
                                    ElseIf TypeOf Columns(i) Is Engine.Data.Column AndAlso CType(Columns(i), Engine.Data.Column).ResetTONullOnCreate Then
                                        value = DBNull.Value
                                    End If
                                End If
                                ' Read-only columns are never filled from the geodatabase. Their
                                ' slot stays Nothing.
                                If Not Columns(i).ReadOnly Then data(i) = value
                            End If
                        End If
                    End If
                Next
            End If
            ' AddNewRow passes False here, so a new buffer row stays Added until Update stores it.
            If esriRow.OID = -1 Then
                row = LoadDataRow(data, acceptChanges)
            Else
                row = GetRow(esriRow.OID)
                If row Is Nothing Then
                    ' A row not loaded before is always added as accepted, whatever acceptChanges
                    ' says, and its OID is recorded for the change events.
                    row = LoadDataRow(data, True)
                    If Not m_loadedRows.Contains(esriRow.OID) Then m_loadedRows.Add(esriRow.OID)
                Else
                    'la vue conudit update la row et raise event changevalue
                    'found od the same id
                    'ne pas modifier la row si elle a été éditée par l'utilisateur
                    If Not row.Dirty Then
                        ' A row the user has edited (Dirty) keeps its local values. Only rows
                        ' without edits are overwritten.
                        row.ItemArray = data
                        If acceptChanges Then CType(row, DataRow).AcceptChanges()
                    End If
                End If
            End If

            'store the connection between the datarow and the esri Feature
            If row IsNot Nothing Then row.SetESRIRow(esriRow)

            Return row
        End Function

        ''' <summary>
        ''' Overwrites a given DataRow with the geodatabase row's values and, unlike LoadData, does
        ''' so whether or not the row was edited. Update uses it after Store to pick up values set
        ''' by the geodatabase.
        ''' </summary>
        Public Sub ReLoadData(ByVal row As System.Data.DataRow, ByVal esriRow As Global.ESRI.ArcGIS.Geodatabase.IRow, Optional ByVal acceptChanges As Boolean = True) Implements ITable.ReLoadData
            If esriRow Is Nothing Then Exit Sub

            Dim i As Integer
            Dim data(Columns.Count - 1) As Object

            If m_esriFieldIndex IsNot Nothing Then
                Dim esriField As IField
                Dim value As Object
                For i = 0 To m_esriFieldIndex.Length - 1 Step +1
                    If m_esriFieldIndex(i) <> -1 Then
                        If m_esriFieldIndex(i) < esriRow.Fields.FieldCount Then
                            esriField = esriRow.Fields.Field(m_esriFieldIndex(i))
                            If esriField.Type <> esriFieldType.esriFieldTypeOID OrElse esriRow.Value(m_esriFieldIndex(i)) >= 0 Then
                                value = esriRow.Value(m_esriFieldIndex(i))
                                ' On an unstored row (OID -1), a field default replaces whatever
                                ' value the buffer holds. A value that is still null, or a string
                                ' that is empty after trimming, then falls back to the column
                                ' default.
                                If esriRow.OID = -1 And Not TypeOf esriField.DefaultValue Is DBNull Then value = esriField.DefaultValue
                                If TypeOf value Is DBNull And esriRow.OID = -1 Then
                                    value = Columns(i).DefaultValue
                                End If
                                If TypeOf value Is String AndAlso Trim(value) = String.Empty And esriRow.OID = -1 Then value = Columns(i).DefaultValue
                                'rejouer lorsque l'utilisateur modifie le contenu d'un champ.
                                If Not Columns(i).ReadOnly Then data(i) = value
                            End If
                        End If
                    End If
                Next 'next field

            End If

            'alim du row à partir du esriRome
            row.ItemArray = data
            ' Update passes False and accepts the row itself afterwards.
            If acceptChanges Then row.AcceptChanges()

        End Sub

        ''' <summary>
        ''' Returns the lookup array itself, not a copy, so code in the same assembly reads the same
        ''' mapping this table uses.
        ''' </summary>
        Friend ReadOnly Property ESRIFieldIndex() As Integer()
            Get
                Return m_esriFieldIndex
            End Get
        End Property
    End Class

End Namespace
