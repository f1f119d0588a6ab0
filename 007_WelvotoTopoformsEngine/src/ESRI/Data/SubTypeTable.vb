' Presents the subtypes of a geodatabase feature class or standalone table as a read-only table of
' code and name rows. Open and BeforeSelect go through OpenTable, which finds the source table by
' the "table_name" attribute in the workspace's default dataset. OpenEsriSubType then resolves
' that source's ISubtypes and FillSubTypes loads one row per subtype. When this table is the
' parent in a relation, BeforeGetParentRows loads from the relation's child table instead. The
' cached m_esriSubTypes reference stops repeated loads until Destroy or ClearRows resets it, and
' adding, updating or acting as a child table all raise NotSupportedException.
Option Strict Off

Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Welvoto.Topoforms.Engine.Data

Namespace ESRI.Data

    Public Class SubTypeTable
        Inherits Welvoto.Topoforms.Engine.Data.Table
        Implements ISubTypes


        ''' <summary>
        ''' Cached subtype source; when it is Nothing, the next OpenTable or BeforeGetParentRows
        ''' loads rows again.
        ''' </summary>
        Protected m_esriSubTypes As Global.ESRI.ArcGIS.Geodatabase.ISubtypes

        ''' <summary>
        ''' Seeds attributes read later, such as table_name used by OpenTable, before the base
        ''' Create runs.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
            Dim pXml As New API.XML(XMLElement)
            'set default connection name 
            pXml.SetAttribute(m_pAttributes, "connection_name", String.Empty, "empty")
            pXml.SetAttribute(m_pAttributes, "table_name", vbNullString, "empty")
            pXml.SetAttribute(m_pAttributes, "field_name", vbNullString, "empty")
            pXml.SetAttribute(m_pAttributes, "null_value", "<Null>", "empty")
            MyBase.Create(Parent, XMLElement)
        End Sub

        Public Overrides Sub Destroy()
            Try
                If m_esriSubTypes IsNot Nothing Then
                    ' Releases only a COM wrapper; errors are swallowed so the reference is
                    ' cleared and the base Destroy still runs.
                    If Runtime.InteropServices.Marshal.IsComObject(m_esriSubTypes) Then Runtime.InteropServices.Marshal.ReleaseComObject(m_esriSubTypes)
                End If
            Catch
            End Try
            m_esriSubTypes = Nothing
            MyBase.Destroy()
        End Sub


        Default Public Overrides ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
            Get
                ' Names are lowercased, so "Insert" and "insert" take the same branch.
                Select Case statusName.ToLower
                    Case "edit", "insert", "update", "delete"
                        ' Edit-type statuses need both the configured status and IsEditable; for
                        ' example, a base "insert" of True with IsEditable False gives False.
                        If MyBase.Status(statusName, [default]) = False OrElse IsEditable = False Then
                            Return False
                        End If
                        Return True
                    Case Else
                        Return MyBase.Status(statusName, [default])
                End Select
            End Get
        End Property
        Public Overrides Sub Open()
            OpenTable()
        End Sub

        Public Overrides Sub ClearRows()
            Me.Rows.Clear()
            m_fillClauses.Clear()
            ' Dropping the reference makes the next OpenTable reload subtypes instead of exiting
            ' early.
            m_esriSubTypes = Nothing
        End Sub

        Public Overrides Function AddNewRow() As Welvoto.Topoforms.Engine.Data.IRow
            ' "%0" in the resource message is replaced by this table's name.
            Throw New NotSupportedException(ResMan.GetString("ERR_SUBTYPE_CANNOT_ADD").Replace("%0", Name))
        End Function

#Region " ISubTypes Implementations"

        Public Overridable ReadOnly Property ESRISubTypes() As Global.ESRI.ArcGIS.Geodatabase.ISubtypes Implements ISubTypes.ESRISubTypes
            Get
                Return m_esriSubTypes
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The order matters: edit and view are computed from the entries added just above, so
        ''' those must exist first.
        ''' </summary>
        Protected Overrides Sub ReadStatus()
            'specify default values
            m_pAttributes.Add("status:select", True)
            m_pAttributes.Add("status:insert", True)
            m_pAttributes.Add("status:update", True)
            m_pAttributes.Add("status:delete", True)
            'insert = true and update = true and delete = true then edit = true
            m_pAttributes.Add("status:edit", Attribute("status:insert", Nothing) And Attribute("status:update", Nothing) And Attribute("status:delete", Nothing))
            m_pAttributes.Add("status:view", Attribute("status:select", Nothing))
        End Sub

#Region " Local Methods "

        Protected Sub OpenTable()
            ' Subtypes are loaded once. Destroy or ClearRows clears the reference, which lets a
            ' later open read them again.
            If m_esriSubTypes IsNot Nothing Then
                Exit Sub
            End If
            ' With Stream we use the same connection as Dataset  
            OpenEsriSubType(Workspace.Dataset("").Tables(MyBase.m_pAttributes.Item("table_name")))
        End Sub

        '############## OVERIDDABLES OF TABLE OR CHILD IMPLEMENTATION
        Protected Overrides Sub BeforeGetChildRows(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow, ByVal pRelation As Welvoto.Topoforms.Engine.Data.Relation)
            Throw New NotSupportedException("SubType Table CAN NOT BE a child table in a relation")
        End Sub

        Protected Overrides Sub BeforeGetParentRows(ByVal pRow As Welvoto.Topoforms.Engine.Data.Row, ByVal pRelation As Welvoto.Topoforms.Engine.Data.Relation)
            If pRow Is Nothing Then
                Exit Sub
            End If
            If pRelation Is Nothing Then
                Exit Sub
            End If
            ' Subtypes come from the child table of the relation, and only if none are loaded yet.
            If m_esriSubTypes Is Nothing AndAlso TypeOf DirectCast(pRelation, System.Data.DataRelation).ChildTable Is ITable Then
                OpenEsriSubType(DirectCast(DirectCast(pRelation, System.Data.DataRelation).ChildTable, ITable))
            End If
            Dim singleKeyValue As Object = Nothing
            Try
                ' Only the first child column is read as the key.
                singleKeyValue = pRow.Item(DirectCast(pRelation, System.Data.DataRelation).ChildColumns(0).ColumnName)
                ' A DBNull key skips the select step entirely.
                If Not TypeOf singleKeyValue Is DBNull Then
                    BeforeSelect(CType(singleKeyValue, String))
                End If
            Catch ex As API.AppException
                Throw ex
            Catch ex As Exception
                Throw ex
            Finally
            End Try
        End Sub

        Protected Overrides Sub BeforeSelect(ByVal WhereClause As String)
            ' Ensures the subtypes are loaded before any select proceeds.
            OpenTable()
            If m_esriSubTypes Is Nothing Then
                Exit Sub
            End If
        End Sub

        Protected Overloads Overrides Function Update(ByVal rows() As Welvoto.Topoforms.Engine.Data.IRow) As Integer
            Throw New NotSupportedException(ResMan.GetString("ERR_SUBTYPE_NOT_UPDATED").Replace("%0", Name))
        End Function

        Public Overrides Function Clone() As Welvoto.Topoforms.Engine.Data.ITable
            Return Nothing
        End Function

        ''' <summary>
        ''' A Nothing source, or one that is neither a feature layer nor a standalone table, leaves
        ''' the cache unchanged and loads no rows.
        ''' </summary>
        Protected Sub OpenEsriSubType(ByVal sourceTable As ITable)
            If sourceTable Is Nothing Then
                Exit Sub
            End If
            Dim pEsriTable As Global.ESRI.ArcGIS.Geodatabase.ITable
            pEsriTable = sourceTable.ESRITable
            If TypeOf pEsriTable Is Global.ESRI.ArcGIS.Carto.IFeatureLayer Then
                Dim pFeatureLayer As Global.ESRI.ArcGIS.Carto.IFeatureLayer
                ' Implicit interface conversion relies on Option Strict Off; the TypeOf test above
                ' checks that the object supports IFeatureLayer.
                pFeatureLayer = pEsriTable
                ' The feature class is assigned to ISubtypes through the same implicit conversion.
                m_esriSubTypes = pFeatureLayer.FeatureClass
                FillSubTypes()
            ElseIf TypeOf pEsriTable Is Global.ESRI.ArcGIS.Carto.IStandaloneTable Then
                Dim pStandAloneTable As Global.ESRI.ArcGIS.Carto.IStandaloneTable
                pStandAloneTable = pEsriTable
                m_esriSubTypes = pStandAloneTable.Table
                FillSubTypes()
            End If
        End Sub


        Protected Sub FillSubTypes()
            If m_esriSubTypes Is Nothing Then
                Exit Sub
            End If
            Try
                Dim pEnumSubtype As Global.ESRI.ArcGIS.Geodatabase.IEnumSubtype
                Dim pRow As Row
                Dim subCode As Long
                Dim subName As String
                ' Bounds of 1 give two slots: index 0 holds the code and index 1 the name.
                Dim pFilter(1) As Object
                pEnumSubtype = m_esriSubTypes.Subtypes
                ' Restarts the enumeration so every subtype is read from the first.
                pEnumSubtype.Reset()
                ' Next returns the subtype name and writes its code into subCode by reference.
                subName = pEnumSubtype.Next(subCode)
                ' An empty name ends the loop.
                Do While subName <> String.Empty
                    pFilter(0) = subCode
                    pFilter(1) = subName
                    ' Each pair becomes one row; subtypes (1, "Main") and (2, "Lateral") would
                    ' give rows [1, "Main"] and [2, "Lateral"].
                    pRow = LoadDataRow(pFilter, True)
                    subName = pEnumSubtype.Next(subCode)
                Loop
            Catch ex As Exception
                ' Errors are traced rather than rethrown, so rows loaded before the failure remain
                ' in the table.
                App.Trace("Fill SubType error : %0", _
                    App.logSeverity.Error, _
                    ex, _
                    m_pXmlElement, _
                    Name
                )
            End Try
        End Sub

#End Region

    End Class

End Namespace
