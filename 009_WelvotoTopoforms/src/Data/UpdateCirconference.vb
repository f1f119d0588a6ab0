' Copies the most recent circumference known for a record into the generated column. SetValue uses
' SearchCirconference to get the newest CIRCONFERENCE row and SearchDiagnostic to get the newest
' DIAGNOSTIC row, both for the record's ID_ARBRE. It then takes CIRC_1M from whichever is newer by
' DT_OBSERVATION. A diagnosis is resolved through SearchEtat to the ETAT row that holds CIRC_1M. A
' value of -1 marks that nothing was found and leaves the column untouched. Each search opens its
' own cursor and releases it in a Finally block before SetValue reads the returned row.
#If Not Void Then
Imports Welvoto.Topoforms.Engine.Data

Namespace Data

    Public Class UpdateCirconference
        Implements Welvoto.Topoforms.Engine.Data.IValueGenerator
        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pxmlElement As Xml.XmlElement
        ''' <summary>
        ''' Parameter table filled by Create and read through Attribute and Identifier.
        ''' </summary>
        Protected m_pAttributes As Hashtable = New Hashtable

        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            Me.m_pParent = Parent
            Me.m_pxmlElement = XMLElement

            '=== Récupération des paramètres ==========================================================================
            Dim xmlParam As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

            ' Only on_update_only is registered, with True as fallback; update_on_load is never
            ' stored, so Attribute returns Nothing for it in SetValue.
            xmlParam.SetAttribute(Me.m_pAttributes, "on_update_only", True, "boolean")
        End Sub

        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
            ' Rien à détruire
        End Sub

        ' Retourne l'Identifiant du générateur
        Public ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Lookup order is identifier, then name, then the XML element's tag name.
                If Me.m_pAttributes.Contains("identifier") Then Return Me.m_pAttributes.Item("identifier")
                If Me.m_pAttributes.Contains("name") Then Return Me.m_pAttributes.Item("name")

                Return Me.m_pxmlElement.Name
            End Get
        End Property

        ' Retourne un attribut du XML
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                ' A missing key or any failure reading the table returns the caller's default.
                Try
                    If Not (Me.m_pAttributes.Contains(Name)) Then Return [default]
                    Return Me.m_pAttributes.Item(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ' Retourne le Workspace.
        Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Returns Nothing unless the parent is an IDataObject.
                If Me.m_pParent Is Nothing OrElse Not TypeOf Me.m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return Nothing
                Return CType(Me.m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Writes the newest available CIRC_1M into column and marks the row dirty. Nothing is
        ''' written when neither source yields a non-null value. The update is skipped while the
        ''' form is loading only when update_on_load compares equal to False.
        ''' </summary>
        Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Return
            If row Is Nothing Then Return

            Dim rowCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

            ' Si update_on_load activé
            If Not (Me.Attribute("update_on_load") = False And Welvoto.Topoforms.Engine.App.CurrentFormStatus = Welvoto.Topoforms.Engine.App.enumFormStatus.IsLoading) Then

                Try
                    ' -1 is the marker tested before writing, so a stored circumference of exactly
                    ' -1 is treated the same as no value.
                    Dim circ As Double = -1
                    ' Both searches run before any branching so their dates can be compared; each
                    ' returns Nothing when its table has no row for this ID_ARBRE.
                    Dim rowCircRan As ESRI.ArcGIS.Geodatabase.IRow = SearchCirconference(row)
                    Dim rowDiagRan As ESRI.ArcGIS.Geodatabase.IRow = SearchDiagnostic(row)

                    ' With neither row, circ stays -1. With only a diagnosis, the value comes
                    ' through ETAT. With only a measurement, its own CIRC_1M is used. With both,
                    ' the dates are compared below.
                    If rowCircRan Is Nothing Then
                        If Not rowDiagRan Is Nothing Then
                            'Recherche dans la table Etat
                            Dim tbl As Welvoto.Topoforms.Engine.Data.ITable = CType(row.Table.Workspace.Dataset("").Tables("ETAT"), Welvoto.Topoforms.Engine.Data.ITable)
                            Dim rowEtatRan As ESRI.ArcGIS.Geodatabase.IRow = SearchEtat(tbl, rowDiagRan)
                            ' A missing ETAT row or a null CIRC_1M in it keeps circ at -1.
                            If Not rowEtatRan Is Nothing AndAlso Not IsDBNull(rowEtatRan.Value(rowEtatRan.Table.FindField("CIRC_1M"))) Then circ = rowEtatRan.Value(rowEtatRan.Table.FindField("CIRC_1M"))
                        End If
                    Else
                        If rowDiagRan Is Nothing Then
                            ' A null CIRC_1M on the measurement keeps circ at -1 instead of
                            ' falling back to anything else.
                            If Not IsDBNull(rowCircRan.Value(rowCircRan.Table.FindField("CIRC_1M"))) Then circ = rowCircRan.Value(rowCircRan.Table.FindField("CIRC_1M"))
                        Else
                            ' The comparison is strict, so on equal observation dates the
                            ' diagnosis (through ETAT) wins over the measurement. A diagnosis
                            ' without a date counts as older.
                            If IsDBNull(rowDiagRan.Value(rowDiagRan.Table.FindField("DT_OBSERVATION"))) OrElse rowCircRan.Value(rowCircRan.Table.FindField("DT_OBSERVATION")) > rowDiagRan.Value(rowDiagRan.Table.FindField("DT_OBSERVATION")) Then
                                ' Reached when the measurement is dated later than the diagnosis,
                                ' or the diagnosis has no date; the measurement's own CIRC_1M is
                                ' used if it is not null.
                                If Not IsDBNull(rowCircRan.Value(rowCircRan.Table.FindField("CIRC_1M"))) Then circ = rowCircRan.Value(rowCircRan.Table.FindField("CIRC_1M"))
                            Else
                                Dim tbl As Welvoto.Topoforms.Engine.Data.ITable = CType(row.Table.Workspace.Dataset("").Tables("ETAT"), Welvoto.Topoforms.Engine.Data.ITable)
                                Dim rowEtatRan As ESRI.ArcGIS.Geodatabase.IRow = SearchEtat(tbl, rowDiagRan)
                                If Not rowEtatRan Is Nothing AndAlso Not IsDBNull(rowEtatRan.Value(rowEtatRan.Table.FindField("CIRC_1M"))) Then circ = rowEtatRan.Value(rowEtatRan.Table.FindField("CIRC_1M"))
                            End If
                        End If
                    End If

                    ' Only a found value is written and flagged dirty, so an existing value
                    ' survives when no source applies.
                    If circ <> -1 Then
                        row.Item(column.ColumnName) = circ
                        row.Dirty = True
                    End If

                Catch ex As Exception
                    Throw ex
                Finally
                    If Not rowCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rowCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rowCursor)
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Returns the newest CIRCONFERENCE row for the record's ID_ARBRE, or Nothing when there is
        ''' none. TableSort orders the filtered rows by DT_OBSERVATION descending, so the first row
        ''' read is the latest observation.
        ''' </summary>
        Private Function SearchCirconference(ByVal row As Welvoto.Topoforms.Engine.Data.IRow) As ESRI.ArcGIS.Geodatabase.IRow

            Dim rowCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

            Try
                Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
                Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
                Dim pESRITable As ESRI.ArcGIS.Geodatabase.ITable
                Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                Dim tblCirc As Welvoto.Topoforms.Engine.Data.ITable
                Try

                    pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    ' ID_ARBRE is concatenated without quotes, so the clause compares it as a
                    ' number, for example ID_ARBRE= 42.
                    pQueryFilter.WhereClause = "ID_ARBRE= " & row.Item("ID_ARBRE")

                    tblCirc = row.Table.Workspace.Dataset("").Tables("CIRCONFERENCE")
                    ' A missing table raises an application error here instead of a null reference
                    ' further down.
                    If tblCirc Is Nothing Then Throw New Welvoto.Topoforms.Engine.API.AppException(modGlobalJALTERIA.ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", "CIRC_1M"), Me.m_pxmlElement)

                    pDataset = CType(tblCirc, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                    pFeatureWorkspace = pDataset.Workspace()
                    pESRITable = CType(tblCirc, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable

                    Dim pTableSort As ESRI.ArcGIS.Geodatabase.TableSort = New ESRI.ArcGIS.Geodatabase.TableSort()
                    With pTableSort
                        .Table = pESRITable
                        .Fields = "DT_OBSERVATION,CIRC_1M"
                        .Ascending("DT_OBSERVATION") = False
                        .QueryFilter = pQueryFilter
                        ' Sort runs after Table, Fields, Ascending and QueryFilter are all set,
                        ' and Rows then reads the sorted result. Nothing is passed in place of a
                        ' cancel tracker.
                        .Sort(Nothing)
                    End With

                    rowCursor = pTableSort.Rows
                    ' Only the first row is read; the cursor is then released in Finally.
                    Return rowCursor.NextRow()

                Catch ex As Exception
                    Throw ex
                End Try
            Finally
                'Libérer le curseur
                If Not rowCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rowCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rowCursor)
            End Try
        End Function

        ''' <summary>
        ''' Runs the same newest-first search as SearchCirconference on DIAGNOSTIC. The sort's field
        ''' list holds DT_OBSERVATION and ID_DIAGNOSTIC, the two values that SetValue and SearchEtat
        ''' read from the returned row.
        ''' </summary>
        Private Function SearchDiagnostic(ByVal row As Welvoto.Topoforms.Engine.Data.IRow) As ESRI.ArcGIS.Geodatabase.IRow

            Dim rowCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

            Try
                Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
                Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
                Dim pESRITable As ESRI.ArcGIS.Geodatabase.ITable
                Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                Dim tblCirc As Welvoto.Topoforms.Engine.Data.ITable
                Try

                    pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    ' Same unquoted numeric comparison on ID_ARBRE as in SearchCirconference.
                    pQueryFilter.WhereClause = "ID_ARBRE= " & row.Item("ID_ARBRE")

                    tblCirc = row.Table.Workspace.Dataset("").Tables("DIAGNOSTIC")
                    ' A missing DIAGNOSTIC table raises an application error before any cursor is
                    ' opened.
                    If tblCirc Is Nothing Then Throw New Welvoto.Topoforms.Engine.API.AppException(modGlobalJALTERIA.ResMan.GetString("ERR_TABLEVALUE_NAME_").Replace("%0", "CIRC_1M"), Me.m_pxmlElement)

                    pDataset = CType(tblCirc, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                    pFeatureWorkspace = pDataset.Workspace()
                    pESRITable = CType(tblCirc, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable

                    Dim pTableSort As ESRI.ArcGIS.Geodatabase.TableSort = New ESRI.ArcGIS.Geodatabase.TableSort()
                    With pTableSort
                        .Table = pESRITable
                        .Fields = "DT_OBSERVATION,ID_DIAGNOSTIC"
                        .Ascending("DT_OBSERVATION") = False
                        .QueryFilter = pQueryFilter
                        .Sort(Nothing)

                    End With

                    rowCursor = pTableSort.Rows
                    ' Only the newest diagnosis is read, and it is returned after the cursor is
                    ' released in Finally.
                    Return rowCursor.NextRow()

                Catch ex As Exception
                    Throw ex
                End Try
            Finally
                'Libérer le curseur
                If Not rowCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rowCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rowCursor)
            End Try
        End Function

        ''' <summary>
        ''' Returns the first ETAT row whose ID_DIAGNOSTIC equals that of the given diagnosis row,
        ''' or Nothing. No ordering is applied, so among several matches the one returned is
        ''' whichever the search yields first.
        ''' </summary>
        Private Function SearchEtat(ByVal pTable As Welvoto.Topoforms.Engine.Data.ITable, ByVal pRowDiagnostic As ESRI.ArcGIS.Geodatabase.IRow) As ESRI.ArcGIS.Geodatabase.IRow

            Dim rowCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

            Try
                Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                ' The identifier is read by field index from the diagnosis row and inserted
                ' unquoted into the clause.
                pQueryFilter.WhereClause = "ID_DIAGNOSTIC= " & (pRowDiagnostic.Value(pRowDiagnostic.Table.FindField("ID_DIAGNOSTIC")))

                Dim pTable2 As ESRI.ArcGIS.Geodatabase.ITable

                pTable2 = CType(pTable, Welvoto.Topoforms.Engine.ESRI.Data.ITable).ESRITable
                ' Recycling is off, so the returned row is its own object rather than one reused
                ' by a following fetch.
                rowCursor = pTable2.Search(pQueryFilter, False)

                Return rowCursor.NextRow()

            Catch ex As Exception
                Throw ex
            Finally
                'Libérer le curseur
                If Not rowCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rowCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rowCursor)
            End Try
        End Function
    End Class

End Namespace

#End If
