' Resolves rows linked to a given row through a named relation, in the parent or child direction,
' and passes them down a chain of nested row requests built from the same XML element. Create
' reads the settings and looks up the relation once. GetRow, GetRows and CreateRow then use that
' relation and the nested requests. Each of the three turns off the dataset's constraints while it
' works and restores the previous setting in Finally. When GetRows finds no related row, it can
' create one related row for each feature in a map layer whose shape intersects the source row's
' shape.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Data.Hierarchic

Namespace Tool

    Public Class SpatialRelationInterpretor
        Inherits RelationInterpretor

        ''' <summary>
        ''' The attribute table is created here so that Create can fill it; Me.Attribute reads from
        ''' it later.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            m_pAttributes = New System.Collections.Hashtable
        End Sub

        ''' <summary>
        ''' The settings are read before anything else so the relation lookup can use dataset_name
        ''' and relation_name.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)

            m_pParent = Parent
            m_pXmlElement = XMLElement

            Dim pApi As New API.XML(XMLElement)
            pApi.SetAttribute(m_pAttributes, "relation_name", Nothing, "empty")
            pApi.SetAttribute(m_pAttributes, "dataset_name", String.Empty, "empty")
            pApi.SetAttribute(m_pAttributes, "auto_create", False, "boolean")

            Try

                ' A failed lookup is only traced, not rethrown, so m_pRelation stays Nothing.
                ' GetRow and CreateRow then return Nothing, and GetRows returns an empty array.
                m_pRelation = Workspace.Dataset(CStr(Me.Attribute("dataset_name"))).Relation(CStr(Me.Attribute("relation_name")))

                If m_pRelation Is Nothing Then
                    Throw New AppException(ESRI.Data.ResMan.GetString("ERR_TOOL_RELATION_NOT_FOUND_").Replace("%0", CStr(Me.Attribute("relation_name"))), m_pXmlElement, System.Windows.Forms.MessageBoxIcon.Error)
                End If

            Catch ex As AppException
                App.Trace(ex, App.logSeverity.Error)
            Catch ex As Exception
                App.Trace(ESRI.Data.ResMan.GetString("ERR_TOOL_GET_RELATION_ERROR_"), App.logSeverity.Error, Nothing, m_pXmlElement, CStr(Me.Attribute("relation_name")), ex.Message)
            End Try

            pApi.SetAttribute(m_pAttributes, "direction", "child", "empty")
            pApi.SetAttribute(m_pAttributes, "filter", "", "empty")

            pApi.SetAttribute(m_pAttributes, "copy_from_last", False, "boolean")
            pApi.SetAttribute(m_pAttributes, "spatial_table_name", String.Empty, "empty")
            pApi.SetAttribute(m_pAttributes, "spatial_column_name", String.Empty, "empty")
            pApi.SetAttribute(m_pAttributes, "column_name", String.Empty, "empty")
            pApi.SetAttribute(m_pAttributes, "select", String.Empty, "empty")

            ' Nested requests are built from the same parent and element. Each entry must be an
            ' IRowRequest, because the row methods cast every value to that type.
            m_pSubRelations = New Collection.Hashtable
            m_pSubRelations.Create(Parent, XMLElement)

        End Sub

        ''' <summary>
        ''' Returns the single related row, creating it if allowed. With nested requests, it returns
        ''' the first non-Nothing row any of them yields for that related row.
        ''' </summary>
        Public Overrides Function GetRow(ByVal pRow As Data.IRow) As Data.IRow

            If pRow Is Nothing Then Return Nothing

            If m_pRelation Is Nothing Then Return Nothing

            Dim CatchException As AppException = Nothing
            Dim d As Data.IDataset = m_pRelation.Dataset
            ' The current constraint setting is kept so that Finally can put it back, even after
            ' an early Return inside the Try.
            Dim Constraint As Boolean = d.EnableConstraint

            Try

                ' Constraints are off while rows are looked up or created, so that a half-linked
                ' new row is not rejected.
                d.EnableConstraint = False

                Dim pTempRow As Data.IRow = Nothing

                If (Me.Attribute("direction").ToString.ToLower = "parent") Then
                    pTempRow = pRow.GetParentRow(CStr(CType(m_pRelation, IObject).Attribute("name")))
                Else
                    pTempRow = pRow.GetChildRow(CStr(CType(m_pRelation, IObject).Attribute("name")))
                End If

                ' The empty Then branch keeps the found row as it is. A row is created only when
                ' none was found, auto_create is True and the source table is editable.
                If Not pTempRow Is Nothing OrElse Not CBool(Me.Attribute("auto_create")) OrElse Not pRow.Table.IsEditable Then
                Else
                    pTempRow = m_pRelation.CreateRow(pRow, Me.Attribute("direction").ToString.ToLower)
                End If

                If CType(m_pSubRelations, System.Collections.Hashtable).Count Then

                    For Each e As DictionaryEntry In DirectCast(m_pSubRelations, System.Collections.Hashtable)

                        Dim pRowRequest As IRowRequest = DirectCast(e.Value, IRowRequest)

                        Dim pRowSubTemp As Data.IRow = pRowRequest.GetRow(pTempRow)

                        ' The first nested request that returns a row wins, and the rest are not
                        ' asked. If every one returns Nothing, control reaches the final Return
                        ' Nothing.
                        If Not pRowSubTemp Is Nothing Then Return pRowSubTemp

                    Next

                Else

                    Return pTempRow

                End If

            Catch ex As AppException
                CatchException = ex
            Catch ex As Exception
                CatchException = New AppException(ex)
            Finally
                ' If restoring the setting itself fails, constraints are forced back on through
                ' the unnamed dataset. The original error is rethrown if there was one; otherwise
                ' the restore error is thrown.
                Try
                    d.EnableConstraint = Constraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()
                    If CatchException Is Nothing Then
                        Throw ex
                    Else
                        Throw CatchException
                    End If
                End Try
                ' A captured error is only rethrown after the constraint setting has been
                ' restored.
                If Not CatchException Is Nothing Then Throw CatchException
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns all related rows, sorted with HierarchyRowCompare when there are two or more. If
        ''' nested requests exist, it returns the concatenation of what each request yields for each
        ''' of those rows.
        ''' </summary>
        Public Overrides Function GetRows(ByVal pRow As Data.IRow) As Data.IRow()

            If pRow Is Nothing Then Return New Data.IRow() {}

            If m_pRelation Is Nothing Then Return New Data.IRow() {}

            Dim CatchException As AppException = Nothing
            Dim d As Data.IDataset = m_pRelation.Dataset
            Dim Constraint As Boolean = d.EnableConstraint

            Try

                d.EnableConstraint = False

                Dim pRows As Data.IRow()

                If (Me.Attribute("direction").ToString.ToLower = "parent") Then
                    pRows = pRow.GetParentRows(CStr(CType(m_pRelation, IObject).Attribute("name")))
                Else
                    pRows = pRow.GetChildRows(CStr(CType(m_pRelation, IObject).Attribute("name")))
                End If

                ' A Nothing result from the relation is turned into an empty array, so later
                ' length checks and loops need no Nothing handling.
                If pRows Is Nothing Then pRows = New Data.IRow() {}

                If Not pRows Is Nothing AndAlso pRows.Length > 1 Then

                    Dim myComp As New Hierarchic.HierarchyRowCompare()
                    Array.Sort(CType(pRows, Array), myComp)

                End If

                Dim i As Integer

                ' i is 1 only when no related row was found. For example, zero child rows gives i
                ' = 1, so CBool(i) is True and auto-creation can go ahead.
                If Not pRows Is Nothing AndAlso pRows.Length Then
                    i = 0
                Else
                    i = 1
                End If

                ' Nothing is created when rows were found, auto_create is off, the table is
                ' read-only, or the source row is a RowEnum.
                If Not CBool(i) OrElse Not CBool(Me.Attribute("auto_create")) OrElse Not pRow.Table.IsEditable Then
                ElseIf TypeOf pRow Is RowEnum Then
                Else

                    ' A detached DataRow is not in a table yet, so it is not linked; an empty
                    ' array is returned instead.
                    If CType(pRow, System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then
                        Return New Data.IRow() {}
                    End If

                    ' Auto-creation here goes through the spatial query, which can make several
                    ' rows, one for each intersecting feature, rather than a single CreateRow.
                    pRows = CreateSpatialRelationRow(pRow)

                End If

                If CType(m_pSubRelations, System.Collections.Hashtable).Count = 0 Then

                    Return pRows

                Else

                    Dim pReturn As Data.IRow() = New Data.IRow() {}
                    Dim lngIndex As Integer

                    ' The results follow the enumeration order of the Hashtable of nested
                    ' requests, then the sorted order of pRows.
                    For Each e As DictionaryEntry In DirectCast(m_pSubRelations, System.Collections.Hashtable)

                        Dim pRowRequest As IRowRequest = DirectCast(e.Value, IRowRequest)

                        For Each r As Data.IRow In pRows

                            Dim pRowSub As Data.IRow() = pRowRequest.GetRows(r)

                            If pRowSub.Length > 0 Then

                                lngIndex = pReturn.Length

                                ' The array grows by exactly the size of each batch. For example,
                                ' batches of 2 then 3 rows give lengths 2 then 5, copied in at
                                ' index 0 then 2.
                                ReDim Preserve pReturn(lngIndex + pRowSub.Length - 1)

                                Array.Copy(pRowSub, 0, pReturn, lngIndex, pRowSub.Length)

                            End If

                        Next

                    Next

                    Return pReturn

                End If

            Catch ex As AppException
                ' An AppException goes straight to the caller; the Finally block still restores
                ' the constraint setting first.
                Throw ex
            Catch ex As Exception
                CatchException = New AppException(ex)
            Finally
                Try
                    d.EnableConstraint = Constraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()
                    If CatchException Is Nothing Then
                        Throw ex
                    Else
                        Throw CatchException
                    End If
                End Try
                If Not CatchException Is Nothing Then Throw CatchException
            End Try

            Return New Data.IRow() {}

        End Function

        ''' <summary>
        ''' Always creates a new related row in the configured direction and marks it Dirty. It then
        ''' asks each nested request to create a row under it and returns the first row one of them
        ''' makes.
        ''' </summary>
        Public Function CreateRow(ByVal pRow As Data.IRow) As Data.IRow

            If pRow Is Nothing Then Return Nothing
            If m_pRelation Is Nothing Then Return Nothing

            Dim CatchException As AppException = Nothing

            Dim d As Data.IDataset = m_pRelation.Dataset
            Dim Constraint As Boolean = d.EnableConstraint

            Try

                d.EnableConstraint = False

                Dim pNewRow As Data.IRow = Nothing

                pNewRow = m_pRelation.CreateRow(pRow, Me.Attribute("direction").ToString.ToLower)

                If Not pNewRow Is Nothing Then

                    ' The new row is flagged Dirty so it is treated as changed and needing to be
                    ' saved.
                    pNewRow.Dirty = True

                    If CType(m_pSubRelations, System.Collections.Hashtable).Count = 0 Then
                        Return pNewRow
                    End If

                    For Each e As DictionaryEntry In DirectCast(m_pSubRelations, System.Collections.Hashtable)

                        Dim pRowRequest As IRowRequest = DirectCast(e.Value, IRowRequest)

                        ' If no nested request creates a row, the loop ends and the method falls
                        ' through to Return Nothing, not to the new row.
                        Dim pRowSub As Data.IRow = pRowRequest.CreateRow(pNewRow)

                        If Not pRowSub Is Nothing Then
                            Return pRowSub
                        End If

                    Next

                Else

                    Return Nothing

                End If

            Catch ex As AppException
                Throw ex
            Catch ex As Exception
                CatchException = New AppException(ex)
            Finally
                Try
                    d.EnableConstraint = Constraint
                Catch ex As Exception
                    Workspace.Dataset("").ForceEnableConstraint()
                    If CatchException Is Nothing Then
                        Throw ex
                    Else
                        Throw CatchException
                    End If
                End Try
                If Not CatchException Is Nothing Then Throw CatchException
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Uses the source row's feature shape to find intersecting features in a project layer.
        ''' For each feature it creates a related row and copies the listed feature fields into it.
        ''' It returns an empty array when the source row has no feature or nothing intersects.
        ''' </summary>
        Private Function CreateSpatialRelationRow(ByVal row As Data.IRow) As Data.IRow()
            Dim pRows() As Data.IRow
            Dim pFilter As Global.ESRI.ArcGIS.Geodatabase.ISpatialFilter = New Global.ESRI.ArcGIS.Geodatabase.SpatialFilter
            Dim pQueryFilter As Global.ESRI.ArcGIS.Geodatabase.IQueryFilter = pFilter
            Dim pCursor As Global.ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Try

                ' Each required setting is checked before any query runs, so a missing setting
                ' raises an AppException before any row is created.
                If m_pAttributes.Item("spatial_table_name") = String.Empty Then
                    Throw New Welvoto.Topoforms.Engine.API.AppException("Le nom de la table utilisée pour la requête spatiale n'est pas défini.")
                End If

                Dim pWhere As String = String.Empty

                Dim pThisRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow = row
                Dim pThisFeature As Global.ESRI.ArcGIS.Geodatabase.IFeature = pThisRow.ESRIRow

                ' A source row with no feature skips the whole query, and the method returns an
                ' empty array.
                If Not pThisFeature Is Nothing Then

                    Dim pShape As Global.ESRI.ArcGIS.Geometry.IGeometry = pThisFeature.Shape
                    Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable = row.Table.Dataset.Tables(Me.Attribute("spatial_table_name"))

                    If pTable Is Nothing Then
                        Throw New Welvoto.Topoforms.Engine.API.AppException("Le nom de la table utilisée pour la requête spatiale n'est pas défini.")
                    End If

                    ' The table's SourceName is used to find the layer, whose feature class is
                    ' then searched; the table object itself is not searched.
                    Dim pLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(pTable.SourceName)

                    If pLayer Is Nothing Then
                        Throw New Welvoto.Topoforms.Engine.API.AppException("La couche utilisée pour la requête spatiale n'est pas définie dans le projet.")
                    End If

                    Dim pClass As Global.ESRI.ArcGIS.Geodatabase.IFeatureClass = pLayer.FeatureClass

                    If Me.Attribute("spatial_column_name") = String.Empty Then
                        Throw New Welvoto.Topoforms.Engine.API.AppException("Le nom du champ utilisé pour la requête spatiale n'est pas défini.")
                    End If

                    Dim pColumnIndexSpatial() As Integer
                    ' spatial_column_name and column_name are comma-separated lists matched by
                    ' position. For example, "A,B" with "X,Y" copies feature field A into row
                    ' column X and B into Y.
                    Dim pColumnSpatial() As String = Me.Attribute("spatial_column_name").split(",")

                    For i As Integer = 0 To pColumnSpatial.Length - 1
                        Dim pIndexSpatial As Integer = pClass.Fields.FindField(pColumnSpatial(i))
                        ' Every listed spatial field must exist in the feature class, or the whole
                        ' call fails before any row is created.
                        If pIndexSpatial = -1 Then Throw New Welvoto.Topoforms.Engine.API.AppException("Le nom du champ utilisé pour la requête spatiale n'existe pas dans la table.")
                        ReDim Preserve pColumnIndexSpatial(i)
                        pColumnIndexSpatial(i) = pIndexSpatial
                    Next

                    If Me.Attribute("column_name") = String.Empty Then
                        Throw New Welvoto.Topoforms.Engine.API.AppException("Le nom du champ utilisé pour copier le résultat de la requête spatiale n'est pas défini.")
                    End If

                    Dim pColumn() As String = Me.Attribute("column_name").split(",")

                    ' The filter matches any feature whose geometry intersects the source shape,
                    ' tested on the class's own shape field.
                    With pFilter
                        .Geometry = pShape
                        .GeometryField = pClass.ShapeFieldName
                        .SpatialRel = Global.ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    End With

                    Dim lngIndex As Integer = 0
                    ' With a non-recycling cursor, each NextFeature returns a separate feature
                    ' object.
                    pCursor = pClass.Search(pQueryFilter, False)
                    Dim pFeature As Global.ESRI.ArcGIS.Geodatabase.IFeature = pCursor.NextFeature

                    While Not pFeature Is Nothing

                        Dim pNewRow As Data.IRow = m_pRelation.CreateRow(row, Me.Attribute("direction").ToString.ToLower)

                        For i2 As Integer = 0 To pColumnIndexSpatial.Length - 1
                            pNewRow(pColumn(i2)) = pFeature.Value(pColumnIndexSpatial(i2))
                        Next

                        ' Each new row is updated as soon as its values are copied, one at a time,
                        ' while the cursor is still open.
                        pNewRow.Update(False)

                        ' The result array grows by one for each feature, so its length equals the
                        ' number of intersecting features found.
                        ReDim Preserve pRows(lngIndex)
                        pRows(lngIndex) = pNewRow

                        lngIndex = lngIndex + 1

                        pFeature = pCursor.NextFeature

                    End While

                End If

                If pRows Is Nothing Then pRows = New Data.IRow() {}

                Return pRows

            Catch ex As Exception
                Throw ex
            Finally
                ' The cursor is a COM object, so it is released in Finally on both success and
                ' failure to free the underlying geodatabase cursor.
                If Not pCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            End Try
        End Function
    End Class
End Namespace
