' Counts the features of a configured layer that relate spatially to the feature being edited, and
' writes that count into the generated column while the form is loading. Create reads the
' parameters into m_pAttributes and rejects a missing table_name. SetValue later reads table_name
' and update_on_load back from that same table. SetValue resolves table_name to a dataset table
' and then to the map layer behind it. It builds one filter from the edited shape plus a condition
' on ACTUEL and the current manager code, walks the resulting cursor, and releases the COM objects
' in a Finally block.
#If Not Void Then

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI
Imports Welvoto.Topoforms.Engine.ESRI.Data

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine

Namespace Data

    Public Class SpatialQueryCount
        Implements IValueGenerator
        ''' <summary>
        ''' Owning engine object; Workspace only yields a value when it is an IDataObject.
        ''' </summary>
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        ''' <summary>
        ''' Parameter table filled by Create and read by Identifier, Attribute and SetValue, keyed
        ''' by XML parameter name.
        ''' </summary>
        Protected m_pAttributes As Hashtable = New Hashtable

        Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            Me.m_pParent = Parent
            Me.m_pxmlElement = XMLElement

            '=== Récupération des paramètres ==========================================================================
            Dim xmlParam As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            ' Each SetAttribute call stores the named XML parameter in m_pAttributes, with the
            ' third argument used as its fallback value, so later code reads the table instead of
            ' the XML.
            xmlParam.SetAttribute(Me.m_pAttributes, "on_update_only", False, "boolean")
            xmlParam.SetAttribute(Me.m_pAttributes, "update_on_load", True, "boolean")
            xmlParam.SetAttribute(Me.m_pAttributes, "table_name", String.Empty, "empty")

            ' Because table_name falls back to an empty string, a configuration without it fails
            ' here at creation rather than on the first SetValue.
            If Me.m_pAttributes.Item("table_name") = String.Empty Then Throw New Welvoto.Topoforms.Engine.API.AppException(ResMan.GetString("ERR_SPATIALQUERY_TABLE"), XMLElement)
        End Sub

        Public Sub Destroy() Implements IValueGenerator.Destroy
            ' Rien à détruire
        End Sub

        Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
            Get
                ' Lookup order is identifier, then name, then the XML element's own tag name, so a
                ' generator with neither parameter is still identified by its tag.
                If Me.m_pAttributes.Contains("identifier") Then Return Me.m_pAttributes.Item("identifier")
                If Me.m_pAttributes.Contains("name") Then Return Me.m_pAttributes.Item("name")

                Return Me.m_pxmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                ' A missing key and any failure while reading the table both return the caller's
                ' default, which is Nothing when omitted.
                Try
                    If Not (Me.m_pAttributes.Contains(Name)) Then Return [default]
                    Return Me.m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Returns Nothing for a missing parent or one that is not an IDataObject, instead
                ' of failing the cast.
                If Me.m_pParent Is Nothing OrElse Not TypeOf Me.m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return Nothing
                Return CType(Me.m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Writes the count into column for row. It returns without writing on null arguments, when
        ''' update_on_load is not True, when the form is not loading, when the row is not an
        ''' ESRI-backed row, or when the row has no feature.
        ''' </summary>
        Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Return
            If row Is Nothing Then Return

            ' Si update_on_load activé
            If Not (Me.Attribute("update_on_load") = True And Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsLoading) Then Return
            ' Only ESRI-backed rows expose a geodatabase row; other row types are left unchanged.
            If Not TypeOf row Is Welvoto.Topoforms.Engine.ESRI.Data.IRow Then Return

            '=== Récupération de l'entité en cours d'édition =========================================================
            Dim curESRIRow As Welvoto.Topoforms.Engine.ESRI.Data.IRow = row
            Dim feature As ESRI.ArcGIS.Geodatabase.IFeature

            Dim iResult As Integer
            Dim pCursor As IFeatureCursor
            Dim pSpatialFilter As ISpatialFilter
            Dim pQueryFilter As IQueryFilter

            ' The underlying geodatabase row is used as an IFeature because its Shape is the
            ' search geometry; a Nothing result ends the method before any query runs.
            feature = curESRIRow.ESRIRow
            If feature Is Nothing Then Return

            pSpatialFilter = New SpatialFilter
            ' pQueryFilter and pSpatialFilter refer to one COM object: properties are set through
            ' the spatial interface and Search receives the query interface.
            pQueryFilter = pSpatialFilter

            ' Set explicitly so the Finally block can tell whether a cursor was ever opened when a
            ' failure happens before Search.
            pCursor = Nothing

            Try
                'Execute query

                'Count
                Dim pTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable
                Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
                Dim pFeature As IFeature
                Dim pFeatureLayer As IFeatureLayer
                Dim pPoint As IGeometry
                Dim pSQL As String
                Dim pPoly As IGeometry
                Dim pREL As IRelationalOperator

                ' Starts at zero so that a search with no matching feature still writes 0 into the
                ' column.
                iResult = 0
                Try
                    ' Récupération de la classe de la classe de points source
                    If Me.m_pAttributes("table_name") = String.Empty Then
                        Throw New AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), Me.m_pxmlElement)
                    End If
                    ' table_name names a dataset table, not a layer; the layer is found afterwards
                    ' from that table's SourceName.
                    pTable = CType(row.Table.Dataset.Tables.Item(Me.Attribute("table_name")), Welvoto.Topoforms.Engine.ESRI.Data.ITable)
                    If pTable Is Nothing Then Throw New AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_TABLE_").Replace("%0", column.ColumnName), Me.m_pxmlElement)

                    ' Récupération de la couche
                    pFeatureLayer = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(pTable.SourceName)
                    ' The layer error message receives table_name for %0, while the table errors
                    ' above receive the column name.
                    If pFeatureLayer Is Nothing Then Throw New AppException(Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_LAYER_").Replace("%0", Me.Attribute("table_name")), Me.m_pxmlElement)

                    ' Récupération de la classe objet
                    pFeatureClass = pFeatureLayer.FeatureClass

                    'Code gest
                    Dim pCodeGest As String
                    Dim pFieldACTUEL As String
                    Dim pFieldCODE As String

                    'Code gest
                    pCodeGest = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()

                    'Build Query
                    pFieldACTUEL = CType(pTable, Welvoto.Topoforms.Engine.Data.ITable).Column("ACTUEL").SourceColumnName
                    ' ACTUEL and CODE_GESTIONNAIRE are logical column names, mapped here to their
                    ' physical field names so the where clause matches the feature class.
                    pFieldCODE = CType(pTable, Welvoto.Topoforms.Engine.Data.ITable).Column("CODE_GESTIONNAIRE").SourceColumnName
                    ' Single quotes in the code are doubled before quoting. For example, physical
                    ' fields ACTUEL and CODE_GEST with a code of AB'C give the clause ACTUEL =  1
                    ' AND CODE_GEST='AB''C'.
                    pSQL = pFieldACTUEL + " =  1 AND " + pFieldCODE + "='" + Replace(pCodeGest, "'", "''") + "'"

                    pPoint = feature.Shape

                    With pSpatialFilter
                        .Geometry = pPoint
                        .GeometryField = pFeatureClass.ShapeFieldName
                        ' Intersects lets the database narrow the candidates; the Within test in
                        ' the loop then decides which of them are counted.
                        .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                        .WhereClause = pSQL
                    End With

                    'Get Points next to polygons
                    pCursor = pFeatureClass.Search(pQueryFilter, False)
                    pFeature = pCursor.NextFeature

                    Do Until pFeature Is Nothing

                        pPoly = pFeature.Shape
                        pREL = pPoly
                        ' A candidate counts only when its own shape lies within the edited
                        ' feature's shape, since Within is called on the candidate with pPoint as
                        ' argument.
                        If pREL.Within(pPoint) Then
                            iResult = iResult + 1
                        End If
                        pFeature = pCursor.NextFeature


                    Loop

                    ' Mise à jour de l'attribut
                    row.Item(column.ColumnName) = iResult

                Catch ex As Welvoto.Topoforms.Engine.API.AppException
                    ' Application exceptions already carry a localized message and the XML
                    ' element, so they are passed on unchanged.
                    Throw ex
                Catch ex As Exception
                    ' Any other failure, COM errors included, is wrapped with the column name
                    ' substituted for %0 in the localized message.
                    Throw New AppException(ex, Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ResMan.GetString("ERR_SPATIALQUERY_GENERATE_").Replace("%0", column.ColumnName), Me.m_pxmlElement)
                End Try

            Finally
                ' Runs in Finally, so the cursor is released whether the count succeeded or threw;
                ' the IsComObject checks skip values that are not COM wrappers.
                If Not pCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                If Not pQueryFilter Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pQueryFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                If Not pSpatialFilter Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pSpatialFilter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
            End Try
        End Sub
    End Class

End Namespace

#End If
