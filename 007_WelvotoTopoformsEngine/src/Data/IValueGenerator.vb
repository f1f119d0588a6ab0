' Four value generators fill a row's column when a form loads or saves. One computes a statistic
' over another table, one increments a counter row in a geodatabase table, one takes the column's
' largest stored value plus one, and one reads NEXTVAL from a database sequence. Each is set up
' once by Create, which copies attributes of its XML element into a Hashtable with defaults;
' SetValue later reads that Hashtable to decide whether and how to write. A value counts as empty
' when it is DBNull, equals "0" or is blank after trimming, and filled values are kept unless the
' statistics generator is configured otherwise.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Xml


Namespace Data

    ''' <summary>
    ''' Generator that writes one aggregate (count, max, min, mean, standardDev or sum) of a column
    ''' in another table, filtered by a configured where clause, into the target column of the
    ''' current row.
    ''' </summary>
    Public Class TableStatistics
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator


#Region "Variables Membres"

        ''' <summary>
        ''' Owner passed to Create; the Workspace property uses it only when it implements
        ''' IDataObject.
        ''' </summary>
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        ''' <summary>
        ''' XML element the generator was configured from, attached to every AppException and trace
        ''' so errors point back to the configuration.
        ''' </summary>
        Protected m_pxmlElement As XmlElement
        ''' <summary>
        ''' Attribute values keyed by attribute name, filled by Create with the given defaults and
        ''' read by Attribute, Identifier and SetValue.
        ''' </summary>
        Protected m_pAttributes As Hashtable

#End Region

#Region "Constructeur"

        Public Sub New()
            MyBase.New()
            m_pAttributes = New Hashtable
        End Sub

#End Region

        ''' <summary>
        ''' Must run before SetValue, since SetValue reads every setting from m_pAttributes; each
        ''' SetAttribute call stores the element's attribute or the default shown, with a type tag
        ''' that governs how the text is read.
        ''' </summary>
        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create

            m_pParent = Parent
            m_pxmlElement = XMLElement
            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            pXML.SetAttribute(m_pAttributes, "on_update_only", False, "empty")                  'Identique que ui "update_if_not_null = true" mais conserve une logique.
            pXML.SetAttribute(m_pAttributes, "update_if_not_null", False, "boolean")            'Dans le cas de la mise a jour d'un champ non null à la sauvegarde.
            ' update_on_load and update_on_save default to True, so unless the XML sets them to
            ' false the generator runs in both form states.
            pXML.SetAttribute(m_pAttributes, "update_on_load", True, "boolean")                 'Dans le cas de la création d'un champ non nulable lors du chargement.
            pXML.SetAttribute(m_pAttributes, "update_on_save", True, "boolean")                 'Dans le cas de la création d'un champ non nulable lors d'une sauvegarde.
            pXML.SetAttribute(m_pAttributes, "table_name", String.Empty, "empty")
            ' A missing required attribute is only traced here and Create carries on; SetValue
            ' checks the same four settings again and throws at that point, so a bad configuration
            ' fails when a value is generated rather than when it is loaded.
            If m_pAttributes("table_name") = String.Empty Then Welvoto.Topoforms.Engine.App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLESTATISTICS_NAME"), Welvoto.Topoforms.Engine.App.logSeverity.Error,
                                                                                                   Nothing, XMLElement)
            pXML.SetAttribute(m_pAttributes, "where_clause", String.Empty, "empty")
            If m_pAttributes("where_clause") = String.Empty Then Welvoto.Topoforms.Engine.App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLETATISTICS_EXPRESSION"), Welvoto.Topoforms.Engine.App.logSeverity.Error,
                                                                                                   Nothing, XMLElement)
            pXML.SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
            If m_pAttributes("column_name") = String.Empty Then Welvoto.Topoforms.Engine.App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLETATISTICS_COLUMN"), Welvoto.Topoforms.Engine.App.logSeverity.Error,
                                                                                                   Nothing, XMLElement)
            pXML.SetAttribute(m_pAttributes, "statistic", String.Empty, "empty")
            If m_pAttributes("statistic") = String.Empty Then Welvoto.Topoforms.Engine.App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLETATISTICS_STATISTIC"), Welvoto.Topoforms.Engine.App.logSeverity.Error,
                                                                                                 Nothing, XMLElement)
        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
        End Sub

        ''' <summary>
        ''' Precedence is identifier, then name, then the element's tag name; for example an element
        ''' with name="total" and no identifier yields "total".
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        ''' <summary>
        ''' Returns the caller's default both when the key is absent and when the lookup throws, so
        ''' callers never see an exception from this property.
        ''' </summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Yields Nothing when there is no parent or the parent is not an IDataObject; otherwise it
        ''' forwards the parent's workspace.
        ''' </summary>
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject = False Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Null column or row is ignored silently; otherwise the form state and the current field
        ''' value decide whether the statistic is computed and written.
        ''' </summary>
        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue

            If column Is Nothing OrElse row Is Nothing Then Return
            ' The form-state check only blocks generation when the matching update_on_load or
            ' update_on_save flag is False; in any other form state both checks pass.
            If Attribute("update_on_load", Nothing) = False And Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsLoading Then Return
            If Attribute("update_on_save", Nothing) = False And Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsSaving Then Return
            Dim pCursor As ICursor = Nothing

            ' The update runs when the field is DBNull, equals "0" or is blank after Trim, or when
            ' update_if_not_null is True, which forces recomputation over an existing value.
            Try

                '-- Si la valeur du champ est déja renseignée, on sort.
                If (TypeOf row.Item(column.ColumnName) Is DBNull OrElse row.Item(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row.Item(column.ColumnName)))) OrElse Attribute("update_if_not_null", Nothing) Then ' conditions de mise à jour
                    Dim pTable As ITable
                    Dim pTableQueryFilter As IQueryFilter
                    Dim pTableESRI As Global.ESRI.ArcGIS.Geodatabase.ITable
                    Dim sTableName As String
                    Dim sWhereClause As String
                    Dim sStatistic As String
                    Dim sColumnName As String
                    Dim pitemStat As IDataStatistics
                    Dim pRes As IStatisticsResults

                    ' The four settings are read and checked in this order, so with several
                    ' missing the error reported names only the first, formatted with the target
                    ' column name.
                    sTableName = m_pAttributes("table_name")
                    If sTableName = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLESTATISTICS_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)

                    sWhereClause = m_pAttributes("where_clause")
                    If sWhereClause = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLETATISTICS_EXPRESSION_").Replace("%0", column.ColumnName), m_pxmlElement)

                    sStatistic = m_pAttributes("statistic")
                    If sStatistic = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLETATISTICS_STATISTIC_").Replace("%0", column.ColumnName), m_pxmlElement)

                    sColumnName = m_pAttributes("column_name")
                    If sColumnName = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLETATISTICS_COLUMN_").Replace("%0", column.ColumnName), m_pxmlElement)

                    ' The source table is looked up by name through the workspace of the row's own
                    ' table, so the statistic is read from the same workspace as the row being
                    ' edited.
                    pTable = CType(CType(row.Table, IDataObject).Workspace.Dataset("").Tables(sTableName), ITable)

                    If pTable Is Nothing Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLESTATISTICS_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)

                    ' The configured clause is passed with the row to UpdateWhereClause; an empty
                    ' result ends the call without touching the field and without an error.
                    sWhereClause = UpdateWhereClause(row, sWhereClause)

                    If sWhereClause = String.Empty Then '-- Verifie que la clause du where est valide.
                        Return
                    End If

                    ' The engine table is unwrapped to its ESRI table because the query filter and
                    ' DataStatistics objects work on ESRI tables and cursors.
                    pTableESRI = CType(pTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable

                    pTableQueryFilter = New QueryFilterClass()
                    pTableQueryFilter.WhereClause = sWhereClause

                    Try

                        ' The cursor is non-recycling (False) and is handed to DataStatistics,
                        ' which consumes it to compute every statistic over sColumnName in one
                        ' pass.
                        pCursor = pTableESRI.Search(pTableQueryFilter, False)
                        pitemStat = New DataStatisticsClass()

                        pitemStat.Field = sColumnName
                        pitemStat.Cursor = pCursor
                        pRes = pitemStat.Statistics

                        ' The match is exact and case-sensitive, so "Sum" or "stddev" falls into
                        ' Case Else; each branch overwrites the target field with one property of
                        ' the results.
                        Select Case sStatistic

                            Case "count"
                                row.Item(column.ColumnName) = pRes.Count
                            Case "max"
                                row.Item(column.ColumnName) = pRes.Maximum
                            Case "min"
                                row.Item(column.ColumnName) = pRes.Minimum
                            Case "mean"
                                row.Item(column.ColumnName) = pRes.Mean
                            Case "standardDev"
                                row.Item(column.ColumnName) = pRes.StandardDeviation
                            Case "sum"
                                row.Item(column.ColumnName) = pRes.Sum
                            Case Else
                                ' Being inside the inner Try, this exception is caught by the
                                ' Catch below and rethrown wrapped in the where-clause message.
                                Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLESTATISTICS_INVALID_").Replace("%0", sStatistic), m_pxmlElement)

                        End Select

                    Catch ex As Exception
                        ' Any failure while searching or aggregating, including a malformed where
                        ' clause, is reported with the clause and the target column substituted
                        ' for %0 and %1.
                        Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_WHERECLAUSE_").Replace("%0", sWhereClause).Replace("%1", column.ColumnName), m_pxmlElement)
                    End Try

                End If

            Catch ex As Welvoto.Topoforms.Engine.API.AppException
                ' AppExceptions raised by the setting checks are passed on as they are, so only
                ' unexpected errors are wrapped with the generic generation message.
                Throw ex
            Catch ex As Exception
                Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_TABLECOUNT_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
            Finally
                ' The COM cursor is released explicitly, whether the call succeeded or failed, so
                ' its database resources are freed at once.
                If Not pCursor Is Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Generator that takes the next number from a counter table: it reads the first row, adds one
    ''' to its second field, stores it back and writes the same number into the target column.
    ''' </summary>
    Public Class UniqueID
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Variables Membres"

        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As XmlElement
        Protected m_pAttributes As Hashtable
        Private Shared m_lastNumberGenerated As Long = 0

#End Region

#Region "Constructeur"

        Public Sub New()
            MyBase.New()
            m_pAttributes = New Hashtable
        End Sub

#End Region

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create

            m_pParent = Parent
            m_pxmlElement = XMLElement
            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            pXML.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            ' The counter table name defaults to SEQ_GLOBALE when the XML gives none.
            pXML.SetAttribute(m_pAttributes, "table_name", "SEQ_GLOBALE", "empty")

        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject = False Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Only empty fields (DBNull, "0" or blank after trimming) receive a number; filled ones
        ''' are left unchanged and no counter row is touched.
        ''' </summary>
        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue

            If column Is Nothing OrElse row Is Nothing Then Return

            Dim pCursor As ICursor = Nothing

            Try
                '-- Si la valeur du champ est déja renseignée, on sort.

                If TypeOf row.Item(column.ColumnName) Is DBNull OrElse row.Item(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row.Item(column.ColumnName))) Then

                    Dim newID As Integer = 0
                    ' The row's table is unwrapped to its ESRI table and viewed as an IDataset
                    ' only to reach its workspace, which must support IFeatureWorkspace to open
                    ' the counter table.
                    Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset = CType(row.Table, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                    Dim pFeatureESRI As IFeatureWorkspace = CType(pDataset.Workspace, IFeatureWorkspace)
                    Dim OneRow As Global.ESRI.ArcGIS.Geodatabase.IRow
                    Dim newTable As Global.ESRI.ArcGIS.Geodatabase.ITable

                    Try
                        ' Failure to open the counter table is turned into an AppException naming
                        ' the configured table, which the outer handler rethrows unchanged.
                        newTable = pFeatureESRI.OpenTable(Attribute("table_name"))
                    Catch exc As Exception
                        Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_UNIQUEID_TABLE_").Replace("%0", CStr(Attribute("table_name"))))
                    End Try

                    ' A Nothing filter returns all rows, and only the first row the cursor yields
                    ' is used as the counter.
                    pCursor = newTable.Search(Nothing, False)
                    OneRow = pCursor.NextRow
                    ' Field index 1 holds the counter; for example a stored 1200 becomes 1201,
                    ' which is written back to the counter row and into the target field.
                    newID = CInt(OneRow.Value(1) + 1)
                    OneRow.Value(1) = newID
                    ' Store persists the incremented counter before the row gets its value, so the
                    ' next call reads 1201 and hands out 1202.
                    OneRow.Store()

                    row.Item(column.ColumnName) = newID

                End If

            Catch ae As Welvoto.Topoforms.Engine.API.AppException
                Throw ae
            Catch ex As Exception
                ' Unexpected errors, such as an empty counter table making OneRow Nothing, are
                ' wrapped with a message naming the target column.
                Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_UNIQUEID_GENERATE_").Replace("%0", column.ColumnName), m_pxmlElement)
            Finally
                If Not pCursor Is Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Generator that numbers an empty column from the largest value already stored in the row's
    ''' own table, combined with the counter kept on the column object for numbers handed out in
    ''' this session.
    ''' </summary>
    Public Class UniqueIDByMax
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Variables Membres"

        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As XmlElement
        Protected m_pAttributes As Hashtable

#End Region

#Region "Constructeur"

        Public Sub New()
            MyBase.New()
            m_pAttributes = New Hashtable
        End Sub

#End Region

        ''' <summary>
        ''' Only on_update_only is read; this generator needs no table or sequence name because it
        ''' works on the row's own table and column.
        ''' </summary>
        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create

            m_pParent = Parent
            m_pxmlElement = XMLElement

            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            pXML.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")

        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject = False Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Null column or row is ignored; an empty field gets the next number and
        ''' column.LastNumberGenerated is updated to match.
        ''' </summary>
        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue

            If column Is Nothing OrElse row Is Nothing Then Return

            Dim pCursor As ICursor = Nothing

            Try
                '-- Si la valeur du champ est déja renseignée, on sort.
                If TypeOf row.Item(column.ColumnName) Is DBNull OrElse row.Item(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row.Item(column.ColumnName))) Then

                    Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset = CType(row.Table, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                    Dim pFeatureESRI As IFeatureWorkspace = CType(pDataset.Workspace, IFeatureWorkspace)

                    ' The sort runs on the same table the row belongs to, so the numbers follow
                    ' values already saved in the target column.
                    Dim pTable As Global.ESRI.ArcGIS.Geodatabase.ITable = CType(row.Table, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                    Dim pTableSort As ITableSort = New TableSortClass()

                    ' The sort covers only the target column over the rows where it is not null,
                    ' so the first row holds the column's largest value.
                    With pTableSort
                        .Table = pTable

                        ' Prepare their properties
                        .Fields = column.ColumnName
                        ' Descending order on the target column places the largest stored value on
                        ' the first row the cursor returns.
                        .Ascending(column.ColumnName) = False

                        ' Set the query filter and sort columns to optimize performance
                        ' The sort is performed on the list of query filter table columns
                        Dim pSortFilter As IQueryFilter = New QueryFilterClass()
                        ' Excluding nulls keeps a null from being returned first, so the first row
                        ' carries a real stored value whenever any exists.
                        pSortFilter.WhereClause = column.ColumnName & " IS NOT NULL"
                        .QueryFilter = pSortFilter

                        ' Perform the sort
                        .Sort(Nothing)
                    End With

                    ' Get the cursor from the table sort object
                    pCursor = pTableSort.Rows

                    Dim OneRow As Global.ESRI.ArcGIS.Geodatabase.IRow
                    OneRow = pCursor.NextRow

                    ' With no stored values at all, numbering continues from the column's own
                    ' counter, for example 0 becomes 1 on a fresh column object.
                    If OneRow Is Nothing Then
                        column.LastNumberGenerated += 1
                    Else
                        ' The descending sort over the non-null values puts the largest stored value
                        ' first, so the stored maximum is used.
                        Dim objectColumnLastNumber As Object = OneRow.Value(pTable.FindField(column.ColumnName))
                        If IsDBNull(objectColumnLastNumber) Then
                            column.LastNumberGenerated += 1
                        Else
                            ' If the session counter is ahead of the database (say counter 45,
                            ' stored max 41), it is incremented to 46 so numbers already given to
                            ' unsaved rows are not repeated; otherwise it jumps to stored max plus
                            ' one, 42 with counter 0.
                            Dim columnLastNumber As Integer = CInt(objectColumnLastNumber)
                            If (column.LastNumberGenerated > columnLastNumber) Then
                                'If the last number is < to the last number generated
                                'aka is input numbers parallele..
                                column.LastNumberGenerated += 1
                            Else
                                'Just get the last in base
                                column.LastNumberGenerated = columnLastNumber + 1
                            End If
                        End If
                    End If
                    ' The target field and the column counter end with the same value, so the next
                    ' call on this column starts from it.
                    row.Item(column.ColumnName) = column.LastNumberGenerated

                End If

            Catch ex As Exception
                ' Errors are rethrown without wrapping, unlike the other generators, so callers
                ' receive the original exception type.
                Throw ex
            Finally
                If Not pCursor Is Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Generator that fills an empty column with the next value of a named database sequence, read
    ''' through a query definition on the row's workspace.
    ''' </summary>
    Public Class UniqueIDBySequence
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Variables Membres"

        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As XmlElement
        Protected m_pAttributes As Hashtable

#End Region

#Region "Constructeur"

        Public Sub New()
            MyBase.New()
            m_pAttributes = New Hashtable
        End Sub

#End Region

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create

            m_pParent = Parent
            m_pxmlElement = XMLElement

            Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            pXML.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
            ' sequence_name has no usable default; an empty value is only traced here and makes
            ' SetValue throw when a value is needed.
            pXML.SetAttribute(m_pAttributes, "sequence_name", String.Empty, "empty")

            If m_pAttributes("sequence_name") = String.Empty Then Welvoto.Topoforms.Engine.App.Trace(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SEQUENCE_NAME"), Welvoto.Topoforms.Engine.App.logSeverity.Error, Nothing, XMLElement)

        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
        End Sub

        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pxmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                If m_pParent Is Nothing OrElse TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject = False Then Return Nothing
                Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Filled fields are left as they are; only DBNull, "0" or blank values cause the sequence
        ''' to be advanced.
        ''' </summary>
        Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue

            If column Is Nothing OrElse row Is Nothing Then Return

            Dim pCursor As ICursor = Nothing

            Try

                '-- Si la valeur du champ est déja renseignée, on sort.
                If TypeOf row.Item(column.ColumnName) Is DBNull OrElse row.Item(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row.Item(column.ColumnName))) Then

                    ' Checked before any database work so a missing sequence name fails with a
                    ' message naming the target column instead of a query error.
                    If m_pAttributes("sequence_name") = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SEQUENCE_NAME_").Replace("%0", column.ColumnName), m_pxmlElement)

                    Dim pDataset As Global.ESRI.ArcGIS.Geodatabase.IDataset = CType(row.Table, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                    Dim pFeatureESRI As IFeatureWorkspace = CType(pDataset.Workspace, IFeatureWorkspace)
                    ' The query definition is created on the workspace of the row's own ESRI
                    ' table, so the sequence is read from that same database.
                    Dim pQueryDef As IQueryDef = pFeatureESRI.CreateQueryDef

                    ' The query selects sequence_name.NEXTVAL from sys.dual, the Oracle form for
                    ' reading a sequence, so each call consumes one sequence value even if the row
                    ' is never saved.
                    pQueryDef.SubFields = m_pAttributes("sequence_name") & ".NEXTVAL"
                    pQueryDef.Tables = "sys.dual"
                    pCursor = pQueryDef.Evaluate()

                    Dim pRow As Global.ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow

                    ' The first and only column of the single returned row is the new sequence
                    ' value and is written to the target field.
                    row.Item(column.ColumnName) = pRow.Value(0)

                End If

            Catch ae As Welvoto.Topoforms.Engine.API.AppException
                Throw ae
            Catch ex As Exception
                ' Unexpected failures, for example an unknown sequence name, are wrapped with a
                ' message naming the sequence rather than the column.
                Throw New Welvoto.Topoforms.Engine.API.AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SEQUENCE_GENERATE_").Replace("%0", CStr(m_pAttributes("sequence_name"))), m_pxmlElement)
            Finally
                If Not pCursor Is Nothing AndAlso Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End Try

        End Sub

    End Class

End Namespace
