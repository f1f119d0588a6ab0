' Holds the shared state of the JALTERIA extension and helpers for its edits. ArcMAP must be
' assigned first, because Extension and Editor look up their objects through it.
' GetConnectionString builds an OLE DB connection string from a geodatabase workspace, prompting
' once for an SDE password and caching it. It also records the database kind that DatabaseType
' reports afterwards. CreerParamDendro fills a management unit's dendrometric fields with the most
' frequent values among its trees, counting them with AddToList. The UpdateExpression overloads
' expand [field] references, and the week helpers compute ISO-style week and year numbers.
Imports Welvoto.Topoforms
Namespace Global.Welvoto.Topoforms
Module modGlobalJALTERIA

    ''' <summary>
    ''' Created lazily by Initialize on the first read of ResMan; m_bInitialized keeps it from being
    ''' rebuilt.
    ''' </summary>
    Private m_pResMan As Resources.ResourceManager
    Private m_bInitialized As Boolean
    ''' <summary>
    ''' Shared value with no logic attached; callers store and read it through SensStrict.
    ''' </summary>
    Private m_sSensStrict As String = String.Empty
    ''' <summary>
    ''' Starts as Autre until a caller sets UgCreerType.
    ''' </summary>
    Private m_eUgCreerType As enmUgCreerType = enmUgCreerType.Autre
    Private m_pArcMap As ESRI.ArcGIS.Framework.IApplication
    Private m_pTaxonomieDataTable As DataTable
    ''' <summary>
    ''' Written only by GetConnectionString in this module and read back through DatabaseType, so it
    ''' reflects the last workspace passed there.
    ''' </summary>
    Public m_pDatabaseType As enmDatabaseType
    ''' <summary>
    ''' Caches the SDE password across calls. While it is non-empty, GetConnectionString reuses it
    ''' and never prompts again.
    ''' </summary>
    Public m_sSDEPassword As String = String.Empty
    Private m_bUpdateDate As Boolean = False

    Public Enum enmUgCreerType
        Arbre
        Selection
        Fusion
        Decoupage
        Autre
    End Enum

    Public Enum enmDatabaseType
        Sde
        Access
        Other
    End Enum

    ' Extension JALTERIA.
    Public ReadOnly Property Extension() As ExtensionJALTERIA.Extension
        Get
            ' Looks the extension up by its registered CLSID in the ArcMap application. Any
            ' failure, including an unset ArcMAP, yields Nothing rather than an exception, so
            ' callers must test the result.
            Try
                Dim pExtUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
                pExtUID.Value = "{00482370-3dea-498e-a7d4-946766e5272b}"
                Return CType(ArcMAP.FindExtensionByCLSID(pExtUID), Welvoto.Topoforms.ExtensionJALTERIA.Extension)

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ' The ArcMap editor.
    Public ReadOnly Property Editor() As ESRI.ArcGIS.Editor.IEditor
        Get
            ' Same lookup as Extension, but by the editor's ProgID. It returns Nothing if ArcMAP
            ' is not set or the editor cannot be found.
            Try
                Dim pExtUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
                pExtUID.Value = "esriEditor.Editor"
                Return CType(ArcMAP.FindExtensionByCLSID(pExtUID), ESRI.ArcGIS.Editor.IEditor)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ResMan() As System.Resources.ResourceManager
        Get
            ' The resource manager is built on first use, so callers never see it uninitialised.
            If Not m_bInitialized Then
                Initialize()
            End If

            Return m_pResMan
        End Get
    End Property

    ''' <summary>
    ''' Must be set by the host before Extension or Editor are read, since both resolve through this
    ''' application object.
    ''' </summary>
    Public Property ArcMAP() As ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pArcMap
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            m_pArcMap = value
        End Set
    End Property

    Public Property TaxonomieDataTable() As DataTable
        Get
            Return m_pTaxonomieDataTable
        End Get
        Set(ByVal value As DataTable)
            m_pTaxonomieDataTable = value
        End Set
    End Property

    Public Property SensStrict() As String
        Get
            Return m_sSensStrict
        End Get
        Set(ByVal value As String)
            m_sSensStrict = value
        End Set
    End Property

    Public Property UgCreerType() As enmUgCreerType
        Get
            Return m_eUgCreerType
        End Get
        Set(ByVal value As enmUgCreerType)
            m_eUgCreerType = value
        End Set
    End Property

    Public ReadOnly Property DatabaseType() As enmDatabaseType
        Get
            Return m_pDatabaseType
        End Get
    End Property

    Public Property UpdateDate() As Boolean
        Get
            Return m_bUpdateDate
        End Get
        Set(ByVal value As Boolean)
            m_bUpdateDate = value
        End Set
    End Property

    'Récupère la chaine de connexion à partir d'un workspace
    Public Function GetConnectionString(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal parentForm As System.Windows.Forms.Form) As String
        ' Also sets m_pDatabaseType as a side effect. On an SDE workspace, an empty password entry
        ' counts as a cancel, and the function then returns an empty string.
        Try
            Dim sConnection As New System.Text.StringBuilder
            Dim pConnectionProperties As ESRI.ArcGIS.esriSystem.IPropertySet = pWorkspace.ConnectionProperties
            Dim vKey As Object = Nothing
            Dim vValue As Object = Nothing
            pConnectionProperties.GetAllProperties(vKey, vValue)

            ' Reset first, so a call that fails later does not leave the type of a previous
            ' workspace in place.
            m_pDatabaseType = enmDatabaseType.Other

            If pWorkspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                m_pDatabaseType = enmDatabaseType.Sde

                Dim bCancel As Boolean = False

                ' The dialog is shown only when no password is cached yet.
                If m_sSDEPassword = String.Empty Then
                    'Demander le mot de passe
                    Dim pfrmP As New frmPassword
                    pfrmP.FormLoad(parentForm)
                    pfrmP.Text = "Entrer le mot de passe pour la connexion SDE"
                    ' Repeats until a password is typed or the dialog is closed with an empty box.
                    ' The wait cursor is dropped while the dialog is open and restored afterwards.
                    Do
                        Cursor.Current = System.Windows.Forms.Cursors.Default
                        pfrmP.ShowDialog(parentForm)
                        If pfrmP.txtPassword.Text <> String.Empty Then
                            m_sSDEPassword = pfrmP.txtPassword.Text
                        Else
                            bCancel = True
                        End If

                        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

                    Loop While m_sSDEPassword = String.Empty And Not bCancel
                    pfrmP.Dispose()
                    pfrmP = Nothing

                End If

                ' On cancel nothing is appended, so the caller receives an empty string.
                If Not bCancel Then
                    'Creer connection string ADO pour SDE
                    sConnection.Append("Provider=ESRI.GeoDB.OleDB.1;")
                    sConnection.Append("Location=" & pConnectionProperties.GetProperty("SERVER") & ";")
                    ' In VB, comparing a String with Nothing treats Nothing like an empty string.
                    ' A missing or empty DATABASE property therefore both skip the Data Source
                    ' entry.
                    If GetConnectionProperty(pConnectionProperties, "DATABASE") <> Nothing Then
                        sConnection.Append("Data Source=" & GetConnectionProperty(pConnectionProperties, "DATABASE") & ";")
                    End If
                    sConnection.Append("User Id=" & pConnectionProperties.GetProperty("USER") & ";")
                    sConnection.Append("Password=" & m_sSDEPassword & ";")
                    sConnection.Append("Instance=" & pConnectionProperties.GetProperty("INSTANCE") & ";")
                    sConnection.Append("Version=" & pConnectionProperties.GetProperty("VERSION") & ";")
                    sConnection.Append("Extended Properties=workspacetype=esriCore.SdeWorkspaceFactory.1;")
                    sConnection.Append("Geometry=OBJECT;")
                End If
            Else
                ' A path ending in .gdb is a file geodatabase and is rejected. Any other local
                ' workspace is treated as a personal geodatabase opened through the Jet provider.
                If pConnectionProperties.GetProperty("DATABASE").EndsWith(".gdb") Then
                    Throw New Welvoto.Topoforms.Engine.API.AppException("Not supported yet")
                Else
                    m_pDatabaseType = enmDatabaseType.Access
                    'Creer connection string ADO pour acces PO
                    sConnection.Append("Provider=Microsoft.Jet.OLEDB.4.0;")
                    sConnection.Append("Data Source=" & pConnectionProperties.GetProperty("DATABASE") & ";")
                End If
            End If

            Return sConnection.ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Matches the name case-insensitively against the workspace's property names and returns the
    ''' paired value. It returns Nothing when no name matches.
    ''' </summary>
    Private Function GetConnectionProperty(ByVal pPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet, ByVal sName As String) As String

        'fonction qui retourne une propriété de connexion (Database etc) à partir de son nom.

        Try
            Dim vKey, vValue As Object
            vKey = Nothing : vValue = Nothing

            ' GetAllProperties fills two parallel arrays, so the same index i addresses a name and
            ' its value.
            pPropertySet.GetAllProperties(vKey, vValue)
            For i As Byte = 0 To pPropertySet.Count - 1
                If String.Compare(vKey(i), sName, True) = 0 Then
                    Return vValue(i)
                End If
            Next i

            Return Nothing

        Catch ex As Engine.API.AppException
            Throw ex
        Catch ex As Exception
            Throw New Welvoto.Topoforms.Engine.API.AppException(ex)
        End Try
    End Function

    ' Update the SelectionContents view which is the view which will show a list of selected elements on screen
    Public Sub UpdateSelectionContentsView(ByVal pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument)

        ' Refreshes the table of contents only when the visible contents view is the selection
        ' view, under either its English or French name. Any error is ignored.
        Try
            ' retrieve the current view
            Dim pView As ESRI.ArcGIS.ArcMapUI.IContentsView = pMxDoc.CurrentContentsView

            If pView.Visible Then
                Select Case pView.Name
                    Case "Selection", _
                         "Sélection"
                        ' refresh the view
                        pMxDoc.UpdateContents()
                End Select
            End If
        Catch ex As Exception
            ' do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Map units per pixel come from the visible map width divided by the device frame width. For
    ''' example, a frame 800 pixels wide showing 4000 map units gives 5 units per pixel, so 3 pixels
    ''' returns 15.
    ''' </summary>
    Public Function ConvertPixelsToMapUnits(ByVal activeView As ESRI.ArcGIS.Carto.IActiveView, ByVal pixelUnits As Double) As Double

        ' Get the ratio of real-world units to screen units.
        ' The screen is an AoRect structure that tells you the device bounds of the rectangle bounding the visible data frame.
        Dim pixelExtent As ESRI.ArcGIS.esriSystem.tagRECT = activeView.ScreenDisplay.DisplayTransformation.DeviceFrame
        Dim pixelWidth As Integer = pixelExtent.right - activeView.ScreenDisplay.DisplayTransformation.DeviceFrame.left
        Dim realWorldDisplayWidth As Double = activeView.ScreenDisplay.DisplayTransformation.VisibleBounds.Width
        Dim pixelsToMapUnits As Double = realWorldDisplayWidth / pixelWidth

        ' Calculate and return the map units.
        Return pixelUnits * pixelsToMapUnits

    End Function

    Private Sub Initialize()
        ' Guards against building a second resource manager if called again.
        If m_bInitialized Then Return

        m_pResMan = New Resources.ResourceManager("Welvoto.Zenvelin.ExtensionJALTERIA", GetType(modGlobalJALTERIA).Assembly)
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Adds one link row between a management unit and a tree, dated with today's date, which
    ''' carries no time part.
    ''' </summary>
    Public Sub CreerLienUgArbre(ByVal pTBUGArbre As ESRI.ArcGIS.Geodatabase.ITable, _
                            ByVal iFldUGArbre_IDUG As Integer, ByVal iFldUGArbre_IDArbre As Integer, ByVal iFldUGArbre_DtDebut As Integer, ByVal iFldUGArbre_Cree As Integer, _
                            ByVal idUG As Long, ByVal idArbre As Long)
        Try
            'ajouter lien dans UGArbre
            Dim pRowUGArbre As ESRI.ArcGIS.Geodatabase.IRow
            pRowUGArbre = pTBUGArbre.CreateRow()
            pRowUGArbre.Value(iFldUGArbre_IDUG) = idUG
            pRowUGArbre.Value(iFldUGArbre_IDArbre) = idArbre
            pRowUGArbre.Value(iFldUGArbre_DtDebut) = Today
            ' A field index of -1 follows the FindField convention for an absent field, so the
            ' flag is written only when the table has that column.
            If iFldUGArbre_Cree <> -1 Then
                pRowUGArbre.Value(iFldUGArbre_Cree) = 1
            End If
            ' Store commits the new row; before this call the values exist only on the row object.
            pRowUGArbre.Store()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' For each tree in listFArbres, the genus is looked up through its taxon. The latest
    ''' diagnostic and environment observations supply the other attributes, and each attribute's
    ''' values are counted. The most frequent values are then written to the unit feature, and to
    ''' pRowUg as well when it is supplied. An attribute with no values for any tree leaves its
    ''' field unchanged.
    ''' </summary>
    Public Sub CreerParamDendro(ByVal pFCUG As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pTblUG As Engine.ESRI.Data.ITable, ByVal pFUG As ESRI.ArcGIS.Geodatabase.IFeature, ByVal pRowUg As Engine.ESRI.Data.IRow, _
                                ByVal listFArbres As ArrayList, ByVal pTblArbre As Engine.ESRI.Data.ITable, ByVal pFCArbre As ESRI.ArcGIS.Geodatabase.IFeatureClass)
        Try

            Dim iFldIDArbre As Integer
            Dim iFldIDARbre_IDTaxon As Integer
            Dim iFldGenre1 As Integer
            Dim iFldGenre2 As Integer
            Dim iFldGenre3 As Integer
            Dim iFldStadeDev As Integer
            Dim iFldEtatGlobal As Integer
            Dim iFldEtatMecanique As Integer
            Dim iFldConduite As Integer
            Dim iFldVitalite As Integer

            Dim listGenres As SortedList(Of String, Integer)
            Dim listStades As SortedList(Of String, Integer)
            Dim listEtats_Mecanique As SortedList(Of String, Integer)
            Dim listEtats_Physiologiques As SortedList(Of String, Integer)
            Dim listEtat_Global As SortedList(Of String, Integer)
            Dim listConduite As SortedList(Of String, Integer)

            Dim pTblTaxonomie As Engine.ESRI.Data.ITable
            Dim pTblDiagnostic As Engine.ESRI.Data.ITable
            Dim pTblEnvironnement As Engine.ESRI.Data.ITable

            ' Obtenir les champs de UG
            iFldGenre1 = pFCUG.FindField(pTblUG.Column("PDEN_GENRE_1").SourceColumnName)
            iFldGenre2 = pFCUG.FindField(pTblUG.Column("PDEN_GENRE_2").SourceColumnName)
            iFldGenre3 = pFCUG.FindField(pTblUG.Column("PDEN_GENRE_3").SourceColumnName)
            iFldStadeDev = pFCUG.FindField(pTblUG.Column("PDEN_STADE_DEVELOP").SourceColumnName)
            iFldEtatGlobal = pFCUG.FindField(pTblUG.Column("PDEN_ETAT_GENERAL").SourceColumnName)
            iFldEtatMecanique = pFCUG.FindField(pTblUG.Column("PDEN_ETAT_MECANIQUE").SourceColumnName)
            iFldConduite = pFCUG.FindField(pTblUG.Column("PDEN_CONDUITE").SourceColumnName)
            iFldVitalite = pFCUG.FindField(pTblUG.Column("PDEN_VITALITE").SourceColumnName)

            ' Obtenir champs lien
            iFldIDARbre_IDTaxon = pFCArbre.FindField(pTblArbre.Column("ID_TAXON").SourceColumnName)
            iFldIDArbre = pFCArbre.FindField(pTblArbre.Column("ID_ARBRE").SourceColumnName)

            ' Obtenir les tables des arbres
            pTblTaxonomie = Extension.Workspace.Dataset("").Tables("TAXONOMIE")
            pTblDiagnostic = Extension.Workspace.Dataset("").Tables("DIAGNOSTIC")
            pTblEnvironnement = Extension.Workspace.Dataset("").Tables("ENVIRONNEMENT")

            ' Genres
            listGenres = New SortedList(Of String, Integer)
            listStades = New SortedList(Of String, Integer)
            listEtats_Mecanique = New SortedList(Of String, Integer)
            listEtats_Physiologiques = New SortedList(Of String, Integer)
            listEtat_Global = New SortedList(Of String, Integer)
            listConduite = New SortedList(Of String, Integer)

            For i As Integer = 0 To listFArbres.Count - 1

                Dim pFCurrentArbre As ESRI.ArcGIS.Geodatabase.IFeature = CType(listFArbres.Item(i), ESRI.ArcGIS.Geodatabase.IFeature)

                ' Obtenir les valeurs des Genres
                If Not TypeOf pFCurrentArbre.Value(iFldIDARbre_IDTaxon) Is DBNull Then
                    Dim rows() As Engine.Data.IRow = pTblTaxonomie.Select("ID_TAXON=" & pFCurrentArbre.Value(iFldIDARbre_IDTaxon), "", -1)
                    If Not rows Is Nothing AndAlso rows.Length > 0 Then
                        If Not TypeOf rows(0).Item("NOM_GENRE") Is DBNull Then
                            AddToList(listGenres, CType(rows(0).Item("NOM_GENRE"), String))
                        End If
                    End If
                End If

                ' Obtenir les valeurs de l'observation la plus récente
                Dim rowsObs() As Engine.Data.IRow = pTblDiagnostic.Select("ID_ARBRE=" & pFCurrentArbre.Value(iFldIDArbre), _
                                                                            "DT_OBSERVATION", -1)
                If Not rowsObs Is Nothing AndAlso rowsObs.Length > 0 Then

                    ' Stades
                    If Not TypeOf rowsObs(rowsObs.Length - 1).Item("STADE_DEVELOP") Is DBNull Then
                        AddToList(listStades, CType(rowsObs(rowsObs.Length - 1).Item("STADE_DEVELOP"), String))
                    End If

                    ' Etats mecaniques
                    If Not TypeOf rowsObs(rowsObs.Length - 1).Item("ETAT_MECANIQUE") Is DBNull Then
                        AddToList(listEtats_Mecanique, CType(rowsObs(rowsObs.Length - 1).Item("ETAT_MECANIQUE"), String))
                    End If

                    ' Etats physiologique
                    If Not TypeOf rowsObs(rowsObs.Length - 1).Item("ETAT_PHYSIOLOGIQUE") Is DBNull Then
                        AddToList(listEtats_Physiologiques, CType(rowsObs(rowsObs.Length - 1).Item("ETAT_PHYSIOLOGIQUE"), String))
                    End If

                    ' Etat global
                    If Not TypeOf rowsObs(rowsObs.Length - 1).Item("ETAT_GLOBAL") Is DBNull Then
                        AddToList(listEtat_Global, CType(rowsObs(rowsObs.Length - 1).Item("ETAT_GLOBAL"), String))
                    End If
                End If


                ' Obtenir les valeurs de l'observation la plus récente
                Dim rowsEnv() As Engine.Data.IRow = pTblEnvironnement.Select("ID_ARBRE=" & pFCurrentArbre.Value(iFldIDArbre), _
                                                                            "DT_OBSERVATION", -1)
                ' Conduite
                If Not rowsEnv Is Nothing AndAlso rowsEnv.Length > 0 Then
                    If Not TypeOf rowsEnv(rowsEnv.Length - 1).Item("CONDUITE") Is DBNull Then
                        AddToList(listConduite, CType(rowsEnv(rowsEnv.Length - 1).Item("CONDUITE"), String))
                    End If
                End If

            Next

            If listGenres.Count > 0 Then

                ' Orders the values by count, highest first. OrderBy keeps equal counts in the
                ' SortedList key order. For example, counts {Acer:2, Tilia:3, Quercus:2} give
                ' Tilia, Acer, Quercus.
                Dim listOrdered As List(Of String) = (From entry In listGenres Order By entry.Value Descending Select entry.Key).ToList

                ' Genre 1
                pFUG.Value(iFldGenre1) = listOrdered(0)
                If Not pRowUg Is Nothing Then _
                    pRowUg.Item(pTblUG.Column("PDEN_GENRE_1").SourceColumnName) = listOrdered(0)

                ' Genre 2
                If listOrdered.Count > 1 Then
                    pFUG.Value(iFldGenre2) = listOrdered(1)
                    If Not pRowUg Is Nothing Then _
                        pRowUg.Item(pTblUG.Column("PDEN_GENRE_2").SourceColumnName) = listOrdered(1)
                End If

                ' Genre 3
                If listOrdered.Count > 2 Then
                    pFUG.Value(iFldGenre3) = listOrdered(2)
                    If Not pRowUg Is Nothing Then _
                        pRowUg.Item(pTblUG.Column("PDEN_GENRE_3").SourceColumnName) = listOrdered(2)
                End If
            End If

            ' Stades
            If listStades.Count > 0 Then

                ' Only the most frequent stage is kept; ties resolve as described for the genera.
                Dim listOrdered As List(Of String) = (From entry In listStades Order By entry.Value Descending Select entry.Key).ToList
                pFUG.Value(iFldStadeDev) = listOrdered(0)
                If Not pRowUg Is Nothing Then _
                    pRowUg.Item(pTblUG.Column("PDEN_STADE_DEVELOP").SourceColumnName) = listOrdered(0)
            End If

            ' Etats mecaniques
            If listEtats_Mecanique.Count > 0 Then
                Dim listOrdered As List(Of String) = (From entry In listEtats_Mecanique Order By entry.Value Descending Select entry.Key).ToList
                pFUG.Value(iFldEtatMecanique) = listOrdered(0)
                If Not pRowUg Is Nothing Then _
                    pRowUg.Item(pTblUG.Column("PDEN_ETAT_MECANIQUE").SourceColumnName) = listOrdered(0)
            End If

            ' Etats physiologique
            If listEtats_Physiologiques.Count > 0 Then
                Dim listOrdered As List(Of String) = (From entry In listEtats_Physiologiques Order By entry.Value Descending Select entry.Key).ToList
                pFUG.Value(iFldVitalite) = listOrdered(0)
                If Not pRowUg Is Nothing Then _
                    pRowUg.Item(pTblUG.Column("PDEN_VITALITE").SourceColumnName) = listOrdered(0)
            End If

            ' Etat global
            If listEtat_Global.Count > 0 Then
                Dim listOrdered As List(Of String) = (From entry In listEtat_Global Order By entry.Value Descending Select entry.Key).ToList
                pFUG.Value(iFldEtatGlobal) = listOrdered(0)
                If Not pRowUg Is Nothing Then _
                    pRowUg.Item(pTblUG.Column("PDEN_ETAT_GENERAL").SourceColumnName) = listOrdered(0)
            End If

            ' Conduite
            If listConduite.Count > 0 Then
                Dim listOrdered As List(Of String) = (From entry In listConduite Order By entry.Value Descending Select entry.Key).ToList
                pFUG.Value(iFldConduite) = listOrdered(0)
                If Not pRowUg Is Nothing Then _
                    pRowUg.Item(pTblUG.Column("PDEN_CONDUITE").SourceColumnName) = listOrdered(0)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ' Expand the [field] references in the expression with the values of the row.
    ' Fields without a value are replaced by an empty string.
    Public Function UpdateExpression(sExpression As String, pRow As Engine.Data.IRow) As String
        ' The rewrite below is shared by both overloads. The value for a missing or null field
        ' expands to an empty string, so the text around the brackets is kept.
        Dim sField As String
        Dim sExpanded As String
        Dim sNewExpression As String = sExpression
        ' InStr returns 1-based positions, and 0 when not found. The loop stops as soon as either
        ' bracket is missing.
        Dim iIndexBegin As Integer = InStr(sNewExpression, "[")
        Dim iIndexEnd As Integer = InStr(sNewExpression, "]")
        Do While iIndexBegin <> 0 AndAlso iIndexEnd <> 0
            ' retrieve the fieldname from the existing expression
            sField = sNewExpression.Substring(iIndexBegin, iIndexEnd - iIndexBegin - 1)

            ' retrieve the value for the field
            If TypeOf pRow.Item(sField) Is DBNull Then
                ' Field has no value; comparing to null fails in LINQ
                sExpanded = String.Empty
            Else
                ' For this overload, a name that is not a column of the row is not checked here;
                ' the outcome depends on the row's Item implementation.
                sExpanded = CType(pRow.Item(sField), String)
            End If

            ' do the expansion, then search on after the inserted value
            Dim iNext As Integer = iIndexBegin + Len(sExpanded)
            ' For "a[x]b" with x = "7", this joins "a", "7" and "b" into "a7b", and the next
            ' search starts at position 3.
            sNewExpression = sNewExpression.Substring(0, iIndexBegin - 1) & sExpanded & sNewExpression.Substring(iIndexEnd)

            iIndexBegin = InStr(iNext, sNewExpression, "[")
            iIndexEnd = InStr(iNext, sNewExpression, "]")
        Loop

        Return sNewExpression
    End Function

    ''' <summary>
    ''' Works like the row overload but resolves names through the feature class. Here an unknown
    ''' field name expands to an empty string instead of failing.
    ''' </summary>
    Public Function UpdateExpression(sExpression As String, pFeature As ESRI.ArcGIS.Geodatabase.IFeature) As String
        Dim sField As String
        Dim sExpanded As String
        Dim sNewExpression As String = sExpression
        Dim iIndexBegin As Integer = InStr(sNewExpression, "[")
        Dim iIndexEnd As Integer = InStr(sNewExpression, "]")
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass

        pFeatureClass = pFeature.Class
        Do While iIndexBegin <> 0 AndAlso iIndexEnd <> 0
            ' retrieve the fieldname from the existing expression
            sField = sNewExpression.Substring(iIndexBegin, iIndexEnd - iIndexBegin - 1)

            ' retrieve the value for the field
            Dim typeWanted As Integer = pFeatureClass.Fields.FindField(sField)
            If typeWanted = -1 Then
                ' Field not found
                sExpanded = String.Empty
            ElseIf TypeOf pFeature.Value(typeWanted) Is DBNull Then
                ' Field has no value; comparing to null fails in LINQ
                sExpanded = String.Empty
            Else
                sExpanded = CType(pFeature.Value(typeWanted), String)
            End If

            ' do the expansion, then search on after the inserted value
            Dim iNext As Integer = iIndexBegin + Len(sExpanded)
            sNewExpression = sNewExpression.Substring(0, iIndexBegin - 1) & sExpanded & sNewExpression.Substring(iIndexEnd)

            iIndexBegin = InStr(iNext, sNewExpression, "[")
            iIndexEnd = InStr(iNext, sNewExpression, "]")
        Loop

        Return sNewExpression
    End Function

    ''' <summary>
    ''' .NET's FirstFourDayWeek rule can differ from the ISO week number for Monday to Wednesday
    ''' near year end. Shifting those days three days forward lands on the Thursday to Saturday of
    ''' the same Monday-based week. That later day falls in the year that owns the week under ISO,
    ''' so its week number is used.
    ''' </summary>
    Public Function GetWeekNumber(dt As DateTime, curCulture As System.Globalization.CultureInfo) As Int64
        ' converted from a Transact SQL function
        Dim nType As DayOfWeek = curCulture.Calendar.GetDayOfWeek(dt)
        Dim workDate As DateTime = dt

        ' DayOfWeek numbers Sunday as 0 and Monday to Wednesday as 1 to 3, so only those three
        ' days are shifted.
        If CType(nType, Int32) >= 1 And CType(nType, Int32) <= 3 Then
            workDate = dt.AddDays(3)

        End If

        Return curCulture.Calendar.GetWeekOfYear(workDate, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)

    End Function

    ' fix two years-through error by returning a 
    ' correct year number for week of year
    Public Function GetYearNumber(dt As DateTime, curCulture As System.Globalization.CultureInfo) As Int64

        Dim nType As DayOfWeek = curCulture.Calendar.GetDayOfWeek(dt)
        Dim workDate As DateTime = dt

        If CType(nType, Int32) >= 1 And CType(nType, Int32) <= 3 Then
            workDate = dt.AddDays(3)
        End If

        Dim weekNumOfWorkDate As Int64 = curCulture.Calendar.GetWeekOfYear(workDate, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)

        ' Early January days that still belong to the last week of the previous year get the
        ' previous year.
        If ((weekNumOfWorkDate = 53) Or (weekNumOfWorkDate = 52)) And (dt.Month = 1) Then 'the weeknumber for last wekk of year
            Return dt.Year - 1                                                       'for december 29 till 31 as well 1 - 2 - 3 - 4 first week of year
        ElseIf (weekNumOfWorkDate = 1) And (workDate.Year > dt.Year) Then
            Return workDate.Year
        Else
            Return dt.Year
        End If

    End Function

    ' Add the key value in the list or increment value by 1 if key exists.
    Private Sub AddToList(pList As SortedList(Of String, Integer), key As String)
        ' Counts occurrences: the first time a key is seen it is stored with 1, and each later
        ' occurrence adds 1.
        If pList.ContainsKey(key) Then
            ' increment list
            pList(key) += 1
        Else
            ' new entry
            pList.Add(key, 1)
        End If
    End Sub


End Module
End Namespace
