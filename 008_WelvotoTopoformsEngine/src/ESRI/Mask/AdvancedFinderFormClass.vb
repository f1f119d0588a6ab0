Imports System.Text
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports Field = Welvoto.Topoforms.Engine.Binding.Info.Field
Imports IDataset = ESRI.ArcGIS.Geodatabase.IDataset
Imports IWorkspace = ESRI.ArcGIS.Geodatabase.IWorkspace
Imports esriWorkspaceType = ESRI.ArcGIS.Geodatabase.esriWorkspaceType

Namespace ESRI.Mask
Partial Public Class AdvancedFinderFormClass
    Inherits Global.Welvoto.Topoforms.Engine.Mask.AdvancedFinderFormClass

    'Code from esri help Dev
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' Pointer-sized form of SetWindowLong. Used with GWL_HWNDPARENT as the index, it changes the
    ''' owner window of hwnd rather than a style value.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr
    Private Const GWL_HWNDPARENT As Integer = (-8)

    ''' <summary>
    ''' Tells Find whether any control supplied input. Find clears it before BuildQuery, and
    ''' AddTextBoxCondition, AddComboBoxCondition and AddDateCondition set it before their binding
    ''' lookups. A control whose binding yields no clause still counts as a criterion.
    ''' </summary>
    Private m_bCriteriaDefined As Boolean = False

    Public Sub New()
        MyBase.New()

        InitializeComponent()


    End Sub


    ''' <summary>
    ''' Searches as the base advanced finder does, with the wildcard and upper-case function of
    ''' the layer's workspace and this form's criteria, whose dates follow that workspace's syntax.
    ''' </summary>
    Protected Overrides Sub Find()
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            ' The managed table must be an Engine.ESRI.Data.ITable that wraps an ESRI table. If
            ' the cast fails, the general handler below reports it with the ERR_ON_FIND message.
            Dim queryTable As ITable = Me.ManagedTable
            ' The table's workspace supplies the wildcard character and the upper-case function
            ' name, so the ESRI clause uses that workspace's own SQL dialect.
            Dim pSQLSyntax As Global.ESRI.ArcGIS.Geodatabase.ISQLSyntax = CType(DirectCast(CType(queryTable, Engine.ESRI.Data.ITable).ESRITable, IDataset).Workspace, Global.ESRI.ArcGIS.Geodatabase.ISQLSyntax)
            ' Starts true. Only AddContainerCondition sets it to false, when a related-table
            ' lookup matches no row.
            Dim bFound As Boolean = True
            ' Two clauses are built side by side and passed together to SelectOracle. pSB keeps
            ' the typed case and always writes dates as #M/D/Y#. pSBEsri upper-cases string
            ' comparisons and writes dates in the workspace's syntax.
            Dim pSB As New StringBuilder
            Dim pSBEsri As New StringBuilder
            ' Reset on every search so criteria from an earlier search do not enable this one.
            m_bCriteriaDefined = False
            ' Walks the search group's children when m_pGroupRecherche is set, otherwise the whole
            ' form.
            Me.BuildQuery(bFound, pSB, pSBEsri, CType(IIf(m_pGroupRecherche Is Nothing, Me, m_pGroupRecherche), System.Windows.Forms.Control), queryTable, _
                pSQLSyntax.GetSpecialCharacter(Global.ESRI.ArcGIS.Geodatabase.esriSQLSpecialCharacters.esriSQL_WildcardManyMatch), pSQLSyntax.GetFunctionName(Global.ESRI.ArcGIS.Geodatabase.esriSQLFunctionName.esriSQL_UPPER))
            ' The fixed filter goes in parentheses and is joined with AND, so an OR inside it
            ' cannot widen the search. For example, criteria A like '%x%' with filter B=1 OR C=2
            ' give A like '%x%' AND (B=1 OR C=2).
            If Me.Filter <> String.Empty Then
                ' Both Appends belong to the single-line If, and pSB's length alone decides the
                ' join for both builders.
                If pSB.Length > 0 Then pSB.Append(" AND ") : pSBEsri.Append(" AND ")
                pSB.Append("(" & Me.Filter & ")") : pSBEsri.Append("(" & Me.Filter & ")")
            End If
            ' Defaults to an empty array so ShowFound always receives one, even when no query
            ' runs.
            Dim pRows() As IRow = New IRow() {}
            ' The query runs only when there is a criterion or a filter, and no container lookup
            ' came back empty. An empty form or a failed related lookup therefore shows no rows
            ' instead of the whole table.
            If (m_bCriteriaDefined Or Me.Filter <> String.Empty) And bFound Then
                ' The form's max_row_retrieved attribute caps the rows returned, and -1 is passed
                ' when it is not set.
                pRows = queryTable.SelectOracle(pSB.ToString, pSBEsri.ToString, "", CInt(Me.Attribute("max_row_retrieved", -1)))
            End If
            ' Called even with no rows, so the result display always reflects this search.
            ShowFound(pRows)
        Catch ex As AppException
            ' Messages raised by the condition builders, such as an invalid typed value, are shown
            ' as they are under the form's title.
            ex.ShowMsg(Me.Text)
        Catch ex As Exception
            ' Any other failure is wrapped with the resource message ERR_ON_FIND before it is
            ' shown.
            Dim findException As New AppException(ex, ResMan.GetString("ERR_ON_FIND"))
            findException.ShowMsg(Me.Text)
        Finally
            ' Restores the cursor whether the search succeeded or failed.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Looks only at the direct children of parentControl and turns each recognised input into one
    ''' clause fragment. Fragments are joined with AND into the two final builders. GroupBox and
    ''' Panel controls contribute only through a relation binding, via AddContainerCondition, which
    ''' calls back into this method for their children. Any other control, such as labels or
    ''' operator combos, is ignored.
    ''' </summary>
    Protected Overloads Sub BuildQuery(ByRef bFound As Boolean, ByRef pSBFinal As StringBuilder, ByRef pSBEsriFinal As StringBuilder, ByVal parentControl As System.Windows.Forms.Control, ByVal queryTable As ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String)
        For Each pControl As System.Windows.Forms.Control In parentControl.Controls
            ' Fresh builders for each control, so every condition is tested for emptiness and
            ' joined on its own.
            Dim pSB As StringBuilder = New StringBuilder
            Dim pSBEsri As StringBuilder = New StringBuilder
            If TypeOf pControl Is Engine.Control.TextBox Then
                ' Empty text boxes add nothing and do not mark a criterion as defined.
                If pControl.Text <> String.Empty Then
                    ' Finds the operator combo whose linked_control attribute names this control.
                    ' When none exists the CType below yields Nothing and the condition uses its
                    ' default operator.
                    Dim controlOperator As System.Windows.Forms.Control = GeLinkedControl(parentControl, pControl.Name)
                    Me.AddTextBoxCondition(pSB, pSBEsri, queryTable, sWildcardManyMatch, sUcaseString, CType(pControl, Engine.Control.TextBox), CType(controlOperator, Engine.Control.ComboBoxOperator))
                    ' AND is added only between two non-empty parts, which avoids a leading or
                    ' doubled AND. For example, final "A = 1" plus fragment "" stays "A = 1".
                    If pSBFinal.Length > 0 And pSB.Length > 0 Then
                        pSBFinal.Append(" AND ")
                    End If
                    pSBFinal.Append(pSB)

                    ' The ESRI clause is joined separately because a fragment can be empty in one
                    ' builder only. Date conditions on workspace types outside the handled cases
                    ' write only pSB.
                    If pSBEsriFinal.Length > 0 And pSBEsri.Length > 0 Then
                        pSBEsriFinal.Append(" AND ")
                    End If
                    pSBEsriFinal.Append(pSBEsri)
                End If
            ElseIf TypeOf pControl Is Engine.Control.ComboBox.ComboBox Then
                ' Combos are always passed on, because AddComboBoxCondition itself checks whether
                ' something is selected.
                Dim controlOperator As System.Windows.Forms.Control = GeLinkedControl(parentControl, pControl.Name)
                Me.AddComboBoxCondition(pSB, pSBEsri, queryTable, sWildcardManyMatch, sUcaseString, CType(pControl, Engine.Control.ComboBox.ComboBox), CType(controlOperator, Engine.Control.ComboBoxOperator))
                If pSBFinal.Length > 0 And pSB.Length > 0 Then
                    pSBFinal.Append(" AND ")
                End If
                pSBFinal.Append(pSB)

                If pSBEsriFinal.Length > 0 And pSBEsri.Length > 0 Then
                    pSBEsriFinal.Append(" AND ")
                End If
                pSBEsriFinal.Append(pSBEsri)
            ElseIf TypeOf pControl Is Engine.Control.DateTimePicker Then
                Dim controlOperator As System.Windows.Forms.Control = GeLinkedControl(parentControl, pControl.Name)
                ' Dates are never upper-cased, so no function name is passed here.
                Me.AddDateCondition(pSB, pSBEsri, queryTable, sWildcardManyMatch, CType(pControl, Engine.Control.DateTimePicker), CType(controlOperator, Engine.Control.ComboBoxOperator))
                If pSBFinal.Length > 0 And pSB.Length > 0 Then
                    pSBFinal.Append(" AND ")
                End If
                pSBFinal.Append(pSB)

                If pSBEsriFinal.Length > 0 And pSBEsri.Length > 0 Then
                    pSBEsriFinal.Append(" AND ")
                End If
                pSBEsriFinal.Append(pSBEsri)
            ElseIf TypeOf pControl Is Engine.Control.GroupBox Or TypeOf pControl Is Engine.Control.Panel Then
                ' bFound is passed ByRef, so an empty related lookup inside the container reaches
                ' Find.
                Me.AddContainerCondition(bFound, pSB, pSBEsri, queryTable, sWildcardManyMatch, sUcaseString, pControl)
                If pSBFinal.Length > 0 And pSB.Length > 0 Then
                    pSBFinal.Append(" AND ")
                End If
                pSBFinal.Append(pSB)

                If pSBEsriFinal.Length > 0 And pSBEsri.Length > 0 Then
                    pSBEsriFinal.Append(" AND ")
                End If
                pSBEsriFinal.Append(pSBEsri)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Resolves the text box's binder from the form identifier and the control name, then takes the
    ''' bound field from the first binding class. It writes a condition on that column according to
    ''' the column's .NET type. Typed values are validated first, and a value that cannot be
    ''' converted raises an AppException naming the column's description.
    ''' </summary>
    Private Overloads Sub AddTextBoxCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As Engine.Control.TextBox, ByVal pControlOperator As Engine.Control.ComboBoxOperator)
        ' Set before any binding check, so a non-empty text box counts as a criterion even if no
        ' column matches.
        Me.m_bCriteriaDefined = True
        Dim pAncestorBinder As IDataReceiver = DataReceiverCollection.DataReceiver(Identifier & "." & pControl.Name)
        If Not pAncestorBinder Is Nothing AndAlso TypeOf pAncestorBinder Is Engine.Binding.Control.Binder Then
            Dim pDataBinder As Engine.Binding.Control.Binder = CType(pAncestorBinder, Engine.Binding.Control.Binder)

            ' Text boxes and date pickers read binding class 0, while combos read class 1.
            Dim pBindingClass As Engine.Binding.[Class].[Class] = DirectCast(pDataBinder.BindingClasses(0), Engine.Binding.[Class].[Class])

            If Not pBindingClass Is Nothing AndAlso TypeOf pBindingClass.BindingInfo Is Field Then
                Dim pBindingField As Field = DirectCast(pBindingClass.BindingInfo, Field)
                ' If the bound parameter is not a column of the table being queried, the control
                ' adds no clause.
                Dim column As IColumn = queryTable.Column(pBindingField.BindingPropertyParameter)
                If Not column Is Nothing Then
                    'generate the where clause
                    Dim sFieldValue As String = String.Empty
                    If TypeOf pControl.Text Is String Then
                        ' Doubling single quotes keeps the value inside the quoted SQL literal
                        ' built below.
                        sFieldValue = pControl.Text.Replace("'", "''")
                    Else
                        sFieldValue = pControl.Text
                    End If
                    ' For string columns pSB compares the column as stored. pSBEsri wraps the
                    ' column in the workspace's upper function and upper-cases the value, so that
                    ' comparison ignores case. With % as wildcard and UPPER as the function, "ab"
                    ' gives NAME like '%ab%' and UPPER(NAME) like '%AB%'.
                    If column.DataType Is System.Type.GetType("System.String") Then
                        pSB.Append(pBindingField.BindingPropertyParameter)
                        pSB.Append(" ")

                        pSBEsri.Append(sUcaseString & "(" & pBindingField.BindingPropertyParameter & ")")
                        pSBEsri.Append(" ")
                        ' With no operator combo the search is a contains match, with wildcards on
                        ' both sides of the value.
                        If pControlOperator Is Nothing Then
                            pSB.Append("like")
                            pSB.Append(" '" & sWildcardManyMatch & sFieldValue & sWildcardManyMatch & "'")

                            pSBEsri.Append("like")
                            pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sFieldValue) & sWildcardManyMatch & "'")
                        Else
                            ' The operator text from the combo is inserted as it stands.
                            pSB.Append(pControlOperator.SelectedItem)
                            pSBEsri.Append(pControlOperator.SelectedItem)

                            ' like and not like get wildcards around the value. Any other operator
                            ' compares against the whole quoted value.
                            Select Case pControlOperator.SelectedItem
                                Case "like", "not like"
                                    pSB.Append(" '" & sWildcardManyMatch & sFieldValue & sWildcardManyMatch & "'")
                                    pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sFieldValue) & sWildcardManyMatch & "'")
                                Case Else
                                    pSB.Append(" '" & sFieldValue & "'")
                                    pSBEsri.Append(" '" & UCase(sFieldValue) & "'")
                            End Select
                        End If
                    ElseIf column.DataType Is System.Type.GetType("System.DateTime") Then
                        Dim oDate As Date
                        Try
                            ' Parsed with the current culture only to validate the value. Failure
                            ' raises an AppException that Find shows as it is.
                            oDate = CDate(sFieldValue)
                        Catch ex As Exception
                            Throw New AppException("La valeur saisie pour le champ " & column.Description & " n'est pas valide.")
                        End Try
                        Dim d As Date = CType(sFieldValue, Date)
                        'permet d'avoir tjs le m/jj/yyyy
                        Dim dateFirst As String = d.Month & "/" & d.Day & "/" & d.Year
                        ' Month and day are written without zero-padding, so single-digit parts
                        ' stay one digit in the #M/D/Y# form.
                        Dim strOperator As String = "="
                        ' Dates take the operator as chosen with no wildcard, and default to
                        ' equality.
                        If Not pControlOperator Is Nothing Then strOperator = CType(pControlOperator.SelectedItem, String)

                        'cas particulier de la base de m.
                        Dim dataset As IDataset = DirectCast(CType(queryTable, Engine.ESRI.Data.ITable).ESRITable, IDataset)
                        Dim workspace As IWorkspace = dataset.Workspace
                        ' The ESRI date syntax depends on the workspace. A local workspace with a
                        ' path ending in .gdb gets date 'Y-M-D'. Other local workspaces get
                        ' #M/D/Y#. File system and remote workspaces get date'Y-M-D'. Any other
                        ' type adds nothing to pSBEsri.
                        Select Case workspace.Type
                            Case esriWorkspaceType.esriLocalDatabaseWorkspace
                                If workspace.PathName.EndsWith(".gdb") Then
                                    pSBEsri.Append(pBindingField.BindingPropertyParameter)
                                    pSBEsri.Append(" ")
                                    pSBEsri.Append(strOperator)
                                    pSBEsri.Append(" date '" & d.Year & "-" & d.Month & "-" & d.Day & "'")
                                Else
                                    pSBEsri.Append(pBindingField.BindingPropertyParameter)
                                    pSBEsri.Append(strOperator)
                                    pSBEsri.Append(" #" & dateFirst & "#")
                                End If
                            Case esriWorkspaceType.esriFileSystemWorkspace, esriWorkspaceType.esriRemoteDatabaseWorkspace
                                pSBEsri.Append(pBindingField.BindingPropertyParameter)
                                pSBEsri.Append(strOperator)
                                pSBEsri.Append("date'" & d.Year & "-" & d.Month & "-" & d.Day & "'")
                        End Select

                        ' The general clause always uses the #M/D/Y# literal, whatever the
                        ' workspace.
                        pSB.Append(pBindingField.BindingPropertyParameter)
                        pSB.Append(strOperator)
                        pSB.Append(" #" & dateFirst & "#")
                    Else
                        ' Decimal, Double, Boolean and other types are converted only to reject
                        ' invalid input. The clause then uses the raw text, unquoted.
                        If column.DataType Is System.Type.GetType("System.Decimal") Then
                            Dim oDecimal As Decimal
                            Try
                                oDecimal = CType(sFieldValue, Decimal)
                            Catch e As Exception
                                Throw New AppException("La valeur saisie pour le champ " & column.Description & " n'est pas valide.")
                            End Try
                        ElseIf column.DataType Is System.Type.GetType("System.Double") Then
                            Dim oDouble As Double
                            Try
                                oDouble = CType(sFieldValue, Double)
                            Catch e As Exception
                                Throw New AppException("La valeur saisie pour le champ " & column.Description & " n'est pas valide.")
                            End Try
                        ElseIf column.DataType Is System.Type.GetType("System.Boolean") Then
                            Dim boolean1 As Boolean
                            Try
                                boolean1 = CType(sFieldValue, Boolean)
                            Catch e As Exception
                                Throw New AppException("La valeur saisie pour le champ " & column.Description & " n'est pas valide.")
                            End Try
                        Else
                            Dim oValue As Object
                            Try
                                ' Types without a case of their own are checked with
                                ' Convert.ChangeType against the column type in the current
                                ' culture.
                                oValue = Convert.ChangeType(sFieldValue, column.DataType, System.Globalization.CultureInfo.CurrentCulture)
                            Catch e As Exception
                                Throw New AppException("La valeur saisie pour le champ " & column.Description & " n'est pas valide.")
                            End Try
                        End If
                        pSB.Append(pBindingField.BindingPropertyParameter)
                        pSB.Append(" ")

                        pSBEsri.Append(pBindingField.BindingPropertyParameter)
                        pSBEsri.Append(" ")
                        If pControlOperator Is Nothing Then
                            pSB.Append("=")
                            pSBEsri.Append("=")
                        Else
                            pSB.Append(pControlOperator.SelectedItem)
                            pSBEsri.Append(pControlOperator.SelectedItem)
                        End If
                        ' The value follows the operator with no space or quotes. For example, 5
                        ' typed with no operator combo gives "COL =5".
                        pSB.Append(sFieldValue)

                        pSBEsri.Append(sFieldValue)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a condition from the selected item's code rather than its displayed text. It runs
    ''' only when a ComboItem is selected and its code is not DBNull, and only then marks a
    ''' criterion as defined. The bound field comes from binding class 1.
    ''' </summary>
    Private Overloads Sub AddComboBoxCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As Engine.Control.ComboBox.ComboBox, ByVal pControlOperator As Engine.Control.ComboBoxOperator)
        ' AndAlso keeps SelectedItem from being inspected when it is Nothing, and leaves DBNull
        ' codes, such as an empty choice, out of the search.
        If Not pControl.SelectedItem Is Nothing AndAlso TypeOf pControl.SelectedItem Is Engine.Control.ComboBox.ComboItem AndAlso Not TypeOf pControl.SelectedCode Is DBNull Then
            Me.m_bCriteriaDefined = True
            Dim pItem As Engine.Control.ComboBox.ComboItem = CType(pControl.SelectedItem, Engine.Control.ComboBox.ComboItem)

            Dim pAncestorBinder As IDataReceiver = DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)
            If Not pAncestorBinder Is Nothing AndAlso TypeOf pAncestorBinder Is Engine.Binding.Control.Binder Then
                Dim pDataBinder As Engine.Binding.Control.Binder = CType(pAncestorBinder, Engine.Binding.Control.Binder)

                Dim pBindingClass As Engine.Binding.[Class].[Class] = CType(pDataBinder.BindingClasses(1), Engine.Binding.[Class].[Class])

                If Not pBindingClass Is Nothing AndAlso TypeOf pBindingClass.BindingInfo Is Field Then
                    Dim pBindingField As Field = CType(pBindingClass.BindingInfo, Field)
                    Dim column As IColumn = queryTable.Column(pBindingField.BindingPropertyParameter)
                    If Not column Is Nothing Then

                        'generate the where clause
                        Dim sFieldValue As String = String.Empty
                        If TypeOf pControl.SelectedCode Is String Then
                            ' String codes get doubled quotes for the SQL literal. Other codes are
                            ' converted with CStr and used unquoted.
                            sFieldValue = pControl.SelectedCode.Replace("'", "''")
                        ElseIf Not TypeOf pControl.SelectedCode Is DBNull Then
                            sFieldValue = CStr(pControl.SelectedCode)
                        End If
                        ' String columns follow the same rules as text boxes: upper-cased on the
                        ' ESRI side, and a contains match when there is no operator.
                        If column.DataType Is System.Type.GetType("System.String") Then
                            pSB.Append(pBindingField.BindingPropertyParameter)
                            pSB.Append(" ")

                            pSBEsri.Append(sUcaseString & "(" & pBindingField.BindingPropertyParameter & ")")
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then

                                pSB.Append("like")
                                pSB.Append(" '" & sWildcardManyMatch & sFieldValue & sWildcardManyMatch & "'")

                                pSBEsri.Append("like")
                                pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sFieldValue) & sWildcardManyMatch & "'")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                                Select Case pControlOperator.SelectedItem
                                    Case "like", "not like"
                                        pSB.Append(" '" & sWildcardManyMatch & sFieldValue & sWildcardManyMatch & "'")
                                        pSBEsri.Append(" '" & sWildcardManyMatch & UCase(sFieldValue) & sWildcardManyMatch & "'")
                                    Case Else
                                        pSB.Append(" '" & sFieldValue & "'")
                                        pSBEsri.Append(" '" & UCase(sFieldValue) & "'")
                                End Select
                            End If
                        ElseIf column.DataType Is System.Type.GetType("System.DateTime") Then
                            'impossible
                        Else
                            ' DateTime columns fall through the empty branch above and add
                            ' nothing. Other types get the code unquoted right after the operator,
                            ' so code 7 with no operator gives "COL =7".
                            pSB.Append(pBindingField.BindingPropertyParameter)
                            pSB.Append(" ")

                            pSBEsri.Append(pBindingField.BindingPropertyParameter)
                            pSBEsri.Append(" ")
                            If pControlOperator Is Nothing Then
                                pSB.Append("=")
                                pSBEsri.Append("=")
                            Else
                                pSB.Append(pControlOperator.SelectedItem)
                                pSBEsri.Append(pControlOperator.SelectedItem)
                            End If
                            pSB.Append(sFieldValue)

                            pSBEsri.Append(sFieldValue)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An unchecked picker adds nothing and does not count as a criterion. A checked one writes a
    ''' date condition only when the bound column is DateTime, using the same workspace-dependent
    ''' syntax as text boxes.
    ''' </summary>
    Private Sub AddDateCondition(ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As ITable, ByVal sWildcardManyMatch As String, ByVal pControl As Engine.Control.DateTimePicker, ByVal pControlOperator As Engine.Control.ComboBoxOperator)
        If Not pControl.Checked Then Exit Sub
        Me.m_bCriteriaDefined = True
        ' The workspace and operator are read before the binding lookups. They are needed only if
        ' a DateTime column is found.
        Dim dataset As IDataset = DirectCast(CType(queryTable, Engine.ESRI.Data.ITable).ESRITable, IDataset)
        Dim workspace As IWorkspace = dataset.Workspace
        Dim strOperator As String = "="
        If Not pControlOperator Is Nothing Then strOperator = CType(pControlOperator.SelectedItem, String)

        Dim pAncestorBinder As IDataReceiver = DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)
        If Not pAncestorBinder Is Nothing AndAlso TypeOf pAncestorBinder Is Engine.Binding.Control.Binder Then
            Dim pDataBinder As Engine.Binding.Control.Binder = CType(pAncestorBinder, Engine.Binding.Control.Binder)

            Dim pBindingClass As Engine.Binding.[Class].[Class] = DirectCast(pDataBinder.BindingClasses(0), Engine.Binding.[Class].[Class])

            If Not pBindingClass Is Nothing AndAlso TypeOf pBindingClass.BindingInfo Is Field Then
                Dim pBindingField As Field = DirectCast(pBindingClass.BindingInfo, Field)
                Dim column As IColumn = queryTable.Column(pBindingField.BindingPropertyParameter)
                If Not column Is Nothing AndAlso column.DataType Is System.Type.GetType("System.DateTime") Then
                    ' The picker already holds a Date, so there is nothing to parse here. Only
                    ' year, month and day are written, and any time of day is dropped.
                    Dim oDate As Date = pControl.Value
                    'permet d'avoir tjs le m/jj/yyyy
                    Dim dateFirst As String = oDate.Month & "/" & oDate.Day & "/" & oDate.Year
                    ' Same workspace switch as for typed dates. Workspace types outside these
                    ' cases leave pSBEsri empty, and only pSB gets the condition.
                    Select Case workspace.Type
                        Case esriWorkspaceType.esriLocalDatabaseWorkspace
                            If workspace.PathName.EndsWith(".gdb") Then
                                pSBEsri.Append(pBindingField.BindingPropertyParameter)
                                pSBEsri.Append(" ")
                                pSBEsri.Append(strOperator)
                                pSBEsri.Append(" date '" & oDate.Year & "-" & oDate.Month & "-" & oDate.Day & "'")
                            Else
                                pSBEsri.Append(pBindingField.BindingPropertyParameter)
                                pSBEsri.Append(strOperator)
                                pSBEsri.Append(" #" & dateFirst & "#")
                            End If
                        Case esriWorkspaceType.esriFileSystemWorkspace, esriWorkspaceType.esriRemoteDatabaseWorkspace
                            pSBEsri.Append(pBindingField.BindingPropertyParameter)
                            pSBEsri.Append(strOperator)
                            pSBEsri.Append("date'" & oDate.Year & "-" & oDate.Month & "-" & oDate.Day & "'")
                    End Select

                    pSB.Append(pBindingField.BindingPropertyParameter)
                    pSB.Append(strOperator)
                    pSB.Append(" #" & dateFirst & "#")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a container bound to a RequestRow whose request is a RelationInterpretor. It builds
    ''' a clause from the container's children against the related table and runs it there. The
    ''' matching rows' keys become an IN condition on the table being queried. A container without
    ''' such a binding adds nothing.
    ''' </summary>
    Private Overloads Sub AddContainerCondition(ByRef bFound As Boolean, ByRef pSB As StringBuilder, ByRef pSBEsri As StringBuilder, ByVal queryTable As ITable, ByVal sWildcardManyMatch As String, ByVal sUcaseString As String, ByVal pControl As System.Windows.Forms.Control)
        Dim pAncestorBinder As IDataReceiver = DataReceiverCollection.DataReceiver(Me.Identifier & "." & pControl.Name)
        If Not pAncestorBinder Is Nothing AndAlso TypeOf pAncestorBinder Is Engine.Binding.Control.Binder Then
            Dim pDataBinder As Engine.Binding.Control.Binder = CType(pAncestorBinder, Engine.Binding.Control.Binder)

            Dim pBindingClass As Engine.Binding.[Class].[Class] = CType(pDataBinder.BindingClasses(0), Engine.Binding.[Class].[Class])

            If Not pBindingClass Is Nothing AndAlso TypeOf pBindingClass Is Engine.Binding.[Class].RequestRow Then
                Dim pRequestRow As Engine.Binding.[Class].RequestRow = CType(pBindingClass, Engine.Binding.[Class].RequestRow)
                If Not pRequestRow Is Nothing AndAlso TypeOf pRequestRow.RowRequest Is Engine.Tool.RelationInterpretor Then
                    Dim pRelation As Engine.Tool.RelationInterpretor = DirectCast(pRequestRow.RowRequest, Engine.Tool.RelationInterpretor)
                    ' Both attributes are required. A direction of "child" follows ChildRelations,
                    ' and any other value follows ParentRelations.
                    Dim relationName As String = CStr(pRelation.Attribute("relation_name"))
                    Dim direction As String = CStr(pRelation.Attribute("direction"))
                    Dim oRelation As System.Data.DataRelation
                    Dim tableChild As ITable
                    Dim parentKey As String
                    Dim childKey As String
                    ' parentKey always names the column in the table being queried, and childKey
                    ' the column in the related table. The relation's parent and child columns
                    ' swap roles with the direction.
                    If direction = "child" Then
                        ' The managed table must also be a System.Data.DataTable, since the
                        ' relation is looked up from its relation collections.
                        oRelation = CType(queryTable, System.Data.DataTable).ChildRelations(relationName)
                        tableChild = CType(oRelation.ChildTable, ITable)
                        parentKey = oRelation.ParentColumns(0).ColumnName
                        childKey = oRelation.ChildColumns(0).ColumnName
                    Else
                        oRelation = CType(queryTable, System.Data.DataTable).ParentRelations(relationName)
                        tableChild = CType(oRelation.ParentTable, ITable)
                        parentKey = oRelation.ChildColumns(0).ColumnName
                        childKey = oRelation.ParentColumns(0).ColumnName
                    End If
                    ' Only the first key column is used below, so relations on several columns are
                    ' refused.
                    If oRelation.ParentColumns.Length > 1 Then
                        Throw New AppException("La recherche avancée n'est pas implémentée pour des relations basées sur plusieurs colonnes.")
                    End If
                    Dim sbWhere As System.Text.StringBuilder = New System.Text.StringBuilder()
                    Dim sbEsriwhere As System.Text.StringBuilder = New System.Text.StringBuilder()
                    ' Recursion lets containers nested inside this one narrow the related table in
                    ' turn.
                    Me.BuildQuery(bFound, sbWhere, sbEsriwhere, pControl, tableChild, sWildcardManyMatch, sUcaseString)
                    ' A container with no filled-in child adds no condition and leaves bFound
                    ' unchanged.
                    If sbWhere.Length > 0 Then
                        ' The related table is queried with no row limit.
                        Dim rowSet() As IRow = tableChild.SelectOracle(sbWhere.ToString(), sbEsriwhere.ToString(), String.Empty, -1)
                        If Not rowSet Is Nothing AndAlso rowSet.Length > 0 Then
                            Dim sb As StringBuilder = New StringBuilder
                            sb.Append(parentKey)
                            sb.Append(" in (")
                            For Each row As IRow In rowSet
                                ' Quoting follows the type of the relation's child column.
                                ' Strings, TimeSpan and DateTime keys are quoted with doubled
                                ' quotes, and other keys are written raw. Keys 3 and 7 give FK in
                                ' (3,7), while keys a and b give FK in ('a','b').
                                If oRelation.ChildColumns(0).DataType Is System.Type.GetType("System.String") OrElse oRelation.ChildColumns(0).DataType Is System.Type.GetType("System.TimeSpan") OrElse oRelation.ChildColumns(0).DataType Is System.Type.GetType("System.DateTime") Then
                                    sb.Append("'")
                                    sb.Append(Convert.ToString(row(childKey)).Replace("'", "''"))
                                    sb.Append("',")
                                Else
                                    sb.Append(row(childKey))
                                    sb.Append(",")
                                End If
                            Next
                            ' Drops the trailing comma. The list is never empty here because
                            ' rowSet has at least one row.
                            sb.Remove(sb.Length - 1, 1)
                            sb.Append(")")

                            ' The same IN list goes into both clauses, with no workspace-specific
                            ' formatting.
                            pSB.Append(sb)
                            pSBEsri.Append(sb)

                            bFound = True
                        Else
                            ' No related row matched, so an always-false condition is written.
                            ' bFound becomes false, which makes Find skip the query and show an
                            ' empty result.
                            pSB.Append(parentKey & " is null and " & parentKey & " is not null")
                            pSBEsri.Append(parentKey & " is null and " & parentKey & " is not null")
                            bFound = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Depth-first search of formParent's descendants for the ComboBoxOperator whose linked_control
    ''' attribute equals controlName. The first match in control order wins, and Nothing is returned
    ''' when none is found.
    ''' </summary>
    Private Function GeLinkedControl(ByVal formParent As System.Windows.Forms.Control, ByVal controlName As String) As System.Windows.Forms.Control
        Try
            For Each element As System.Windows.Forms.Control In formParent.Controls
                If TypeOf element Is Engine.Control.ComboBoxOperator Then
                    Dim controlLinked As Engine.Control.ComboBoxOperator = CType(element, Engine.Control.ComboBoxOperator)
                    If controlLinked.Attribute("linked_control") = controlName Then
                        Return element
                    End If
                End If
                ' Recurses into every child, including the operator combos themselves, so
                ' operators inside nested containers are also found.
                Dim linkedControl As System.Windows.Forms.Control = Me.GeLinkedControl(element, controlName)
                If Not linkedControl Is Nothing Then
                    Return linkedControl
                End If
            Next
            Return Nothing
        Catch ex As AppException
            ' AppExceptions pass through unchanged.
            Throw ex
        Catch ex As Exception
            ' Other failures are wrapped with the ERR_GET_CONTROL message, with %0 replaced by the
            ' control name.
            Throw New AppException(ex, modGlobal.ResMan.GetString("ERR_GET_CONTROL").Replace("%0", controlName))
        End Try
    End Function
End Class
End Namespace
