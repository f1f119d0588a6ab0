Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Class
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Binding.Type
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Control.Filler

Namespace Control.ComboBox

    <ToolboxBitmap(GetType(Windows.Forms.ComboBox))> _
    Public Class ComboBox
        Inherits Windows.Forms.ComboBox
        Implements IComboBox

        Protected m_pParent As IObject
        Protected m_pXmlElement As System.Xml.XmlElement
        Protected m_pAttributes As Hashtable
        Protected m_bAlwaysDisabled As Boolean = False

        Protected m_pDataSender As IDataReceiver
        Protected m_pFillerManager As Filler.IManager
        Protected m_pBindingItemClasses As IDataReceiver

        Protected m_previousSelectedItem As Integer = -1                'combo box : définit quel ComboItem doit être désélectionné lorsqu'on en réssélectionne un autre
        Protected m_bSelectedChanging As Boolean = False                'combo box : indique si on est en cours de changement de l'élément sélectionné
        Protected m_pItemCodes As Hashtable                             'combo box : permet de retrouver rapidement l'élément contenant un code donné
        Protected m_lastSelectedItem As IComboItem                      'combo box : contient le dernier élément sélectionné
        'row bound
        Protected m_pRows As IRow()
        Protected m_pCustomSource As New Windows.Forms.AutoCompleteStringCollection()
        'autocomplete
        Protected m_pAcceptButton As Windows.Forms.Control 'bouton défini comme AcceptButton de la fenêtre lors du OnEnter() du combo en auto-completion
        Protected m_pCancelButton As Windows.Forms.Control 'bouton défini comme CancelButton de la fenêtre lors du OnEnter() du combo en auto-completion
        Protected m_oldAutoCompleteMode As Windows.Forms.AutoCompleteMode = Windows.Forms.AutoCompleteMode.None 'mémorise l'état précédent de AutoCompleteMode lorsqu'il est modifié suite au Disable

        Public Sub New()
            ' Owner drawing is required so that OnDrawItem can paint the text of items and the
            ' disabled colours.
            Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed

            'create watchfull hash tables
            Me.m_pAttributes = New Hashtable
            Me.m_pItemCodes = New Hashtable
        End Sub

        'IObject
        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            'create XML helper
            Dim pXML As New XML(XMLElement)

            'attributes
            pXML.SetAttribute(Me.m_pAttributes, "combo_item_assembly_name", Nothing, "empty")
            pXML.SetAttribute(Me.m_pAttributes, "combo_item_class_name", Nothing, "empty")
            pXML.SetAttribute(Me.m_pAttributes, "filled_with_domain", False, "boolean")
            pXML.SetAttribute(Me.m_pAttributes, "is_subtype", False, "boolean")
            pXML.SetAttribute(Me.m_pAttributes, "filled_from_subtype", False, "boolean")
            pXML.SetAttribute(Me.m_pAttributes, "send_main_row", False, "boolean")
            pXML.SetAttribute(Me.m_pAttributes, "add_null_item", False, "boolean")
            pXML.SetAttribute(Me.m_pAttributes, "select_if_one_item", True, "boolean")


            'données
            Me.CreateDataSender(pXML.LoadReferenceTag("data_sender_node", False, False, True))
            Me.CreateFillerManager(pXML.LoadReferenceTag("filler_manager_node", False, False, True))
            Me.CreateBindingItemClasses(pXML.LoadReferenceTag("binding_item_classes_node", True, False, True))

        End Sub

        Public Sub Destroy() Implements IObject.Destroy
            If Not Me.m_pFillerManager Is Nothing Then
                CType(Me.m_pFillerManager, IObject).Destroy()
            End If

            If Not Me.m_pBindingItemClasses Is Nothing Then
                CType(Me.m_pBindingItemClasses, IObject).Destroy()
            End If

            ' Unbinding last resets the selection memory after the filler and item classes are
            ' destroyed.
            Me.UnbindData(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Identifier falls back from the identifier attribute to the name attribute and then to
        ''' the XML element name.
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If Me.m_pAttributes.Contains("identifier") Then
                    Return CStr(Me.m_pAttributes.Item("identifier"))
                Else
                    If Me.m_pAttributes.Contains("name") Then
                        Return CStr(Me.m_pAttributes.Item("name"))
                    Else
                        Return m_pXmlElement.Name
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' A missing attribute, or any error while reading one, returns the given default.
        ''' </summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    If Not Me.m_pAttributes.Contains(Name) Then
                        Return [default] 'on retourne la valeur par défaut si le paramètre n'est pas trouvé
                    Else
                        Return Me.m_pAttributes(Name)
                    End If
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        'Accesseurs
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IRowHandler.Workspace
            Get
                'si le parent n'existe pas ou qu'il n'implémente pas IDataObject / retourner Nothing
                If Me.m_pParent Is Nothing OrElse Not TypeOf (Me.m_pParent) Is Data.IDataObject Then
                    Return Nothing
                End If

                'sinon recuperer le workspace du IDataObject
                Return CType(Me.m_pParent, Data.IDataObject).Workspace
            End Get
        End Property

        'IDataReceiver
        Public Overridable Function BindData(ByVal pRows As IRow(), Optional ByVal Behaviour As String = "") As Object Implements IDataReceiver.BindData
            'this is one-shot binding... rows are never effectively binded... just exploded to fill the combo
            If Me.m_pFillerManager Is Nothing = False Then
                'store the related rows
                Me.m_pRows = pRows

                'fill the combo
                If (Me.m_pAttributes("filled_with_domain") = False And AutoCompleteMode = AutoCompleteMode.None) Or Me.Items.Count = 0 Then
                    Me.Fill()
                End If

                'selectionner l'item qui contient les données correspondantes
                Me.OnSelectedIndexChanged(New EventArgs)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' New data is bound exactly like ordinary data.
        ''' </summary>
        Function BindNewData(ByVal pRows As IRow()) As Object Implements IDataReceiver.BindNewData
            Return Me.BindData(pRows, "")
        End Function

        Public Overridable Sub UnbindData(ByVal pRows As IRow(), ByVal eTransaction As transactionAction) Implements IDataReceiver.UnbindData
            'simply clear the combo
            If Me.m_pAttributes("filled_with_domain") = False And AutoCompleteMode = AutoCompleteMode.None Then
                Me.Clear()
            End If

            Me.m_previousSelectedItem = -1
            Me.m_lastSelectedItem = Nothing
            ' Editable combos also clear their text and selection, under the guard flag so that
            ' receivers are not notified.
            If DropDownStyle = ComboBoxStyle.DropDown Then
                Text = ""
                Me.m_bSelectedChanging = True
                SelectedItem = Nothing
                Me.m_bSelectedChanging = False
            End If
        End Sub

        'IRowHandler interface implementation
        Public Sub UpdateRow(ByRef cancel As Boolean) Implements IRowHandler.UpdateRow
            'specifications
            'modif pour liste deroulante avec filtrage par autocompletion
            If Me.m_pAttributes("filled_with_domain") = True Or AutoCompleteMode <> AutoCompleteMode.None Then
                Return
            End If

            ' The items are rebuilt from the filler before the update, so the selected item
            ' matches the current rows.
            Clear()
            Fill()

            If Not Me.m_lastSelectedItem Is Nothing Then
                Dim item As IComboItem = Nothing

                'retrieve the current combo item based on the row
                If Not Me.m_lastSelectedItem.Code Is Nothing Then
                    ' Clear destroyed the old items, so the item equal to the last selection is
                    ' looked up again in the refilled list. Code is used first and display text
                    ' second.
                    item = CType(Me.m_pItemCodes.Item(Me.m_lastSelectedItem.Code), IComboItem)
                End If

                'if not found : try based on the value
                If item Is Nothing Then
                    For Each candidate As IComboItem In Me.Items
                        'know wich value 
                        If candidate.Text = Me.m_lastSelectedItem.Text Then
                            item = candidate
                            Exit For
                        End If
                    Next
                End If

                If Not item Is Nothing Then
                    'select the item
                    Me.SelectedItem = item

                    'update the row
                    Dim row As IRow = item.Data
                    If Not row Is Nothing Then
                        ' cancel is set when Update reports 0 affected rows.
                        cancel = (0 = row.Update(False))

                        'refresh the selected item
                        Me.RefreshSelection()
                    End If
                End If
            End If
        End Sub

        Public Sub UndoRow() Implements IRowHandler.UndoRow
            'specifications
            'modif pour liste deroulante avec filtrage par autocompletion
            If AutoCompleteMode <> AutoCompleteMode.None Then
                Return
            End If

            If Not Me.m_lastSelectedItem Is Nothing Then

                'retrieve the current combo item based on the row
                Dim row As IRow = Me.m_lastSelectedItem.Data
                If Not row Is Nothing Then
                    row.Undo()

                    'refresh the selected item
                    Me.RefreshSelection()
                End If
            End If
        End Sub

        ''' <summary>
        ''' This control only lists existing rows. Creating or copying rows is always refused.
        ''' </summary>
        Public Sub AddRow() Implements IAggregator.AddRow
            Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_CREATEROW").Replace("%0", Me.Name))
        End Sub

        Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements IAggregator.CopyRow
            Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_CREATEROW").Replace("%0", Me.Name))
        End Sub

        Function GetBindedRows() As IRow() Implements IRowHandler.GetBindedRows
            Return m_pRows
        End Function

        Public Sub DeleteRow(ByRef cancel As Boolean) Implements IRowHandler.DeleteRow
            'specifications 
            'modif pour liste deroulante avec filtrage par autocompletion
            If AutoCompleteMode <> AutoCompleteMode.None Then
                Return
            End If

            If Not Me.m_lastSelectedItem Is Nothing Then
                Dim item As IComboItem = Me.m_lastSelectedItem
                Dim index As Integer = Me.Items.IndexOf(item)

                'retrieve the current combo item based on the row
                Dim row As IRow = item.Data
                If Not row Is Nothing Then
                    'delete the row
                    row.Delete()

                    'refresh the selected item
                    Me.RefreshSelection()
                End If
            End If
        End Sub

        Public Overridable Sub RefreshRow() Implements IRowHandler.RefreshRow
            'modif pour liste deroulante avec filtrage par autocompletion
            If AutoCompleteMode <> AutoCompleteMode.None Then
                Return
            End If

            If Not Me.m_lastSelectedItem Is Nothing Then
                Dim item As IComboItem = Me.m_lastSelectedItem

                'retrieve the current combo item based on the row
                Dim row As IRow = item.Data
                If Not row Is Nothing Then
                    'refresh the row
                    row.Refresh()

                    'refresh the selected item
                    Me.RefreshSelection()
                End If
            End If
        End Sub

        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IAggregator.GetInfoRow
            Return Nothing
        End Function

        Public Sub Locate() Implements ISynchronizable.Locate
            Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_LOCATE").Replace("%0", Me.Name))
        End Sub

        Public Sub AddToSelection() Implements ISynchronizable.AddToSelection
            Throw New NotSupportedException(ResMan.GetString("ERR_CONTROL_CANNOT_ADDSELECTION").Replace("%0", Me.Name))
        End Sub

        'IComboBox
        Public Sub SetRelated(ByVal relatedRow As IRow) Implements ISynchronizable.SetRelated

            ' With no bound rows there is nothing to link the related row to, so nothing is done.
            If Me.m_pRows Is Nothing OrElse Me.m_pRows.Length = 0 Then Return

            Dim table As System.Data.DataTable = CType(Me.m_pRows(0).Table, System.Data.DataTable)
            Dim bRelationCreated As Boolean = False
            Dim relation As Relation

            Try

                'dans cet ordre.
                'si relation entre le Package (relatedRow) et ComboRow (m_pRows(0)) alors on fixe Parent
                For Each relation In table.ParentRelations
                    If relation.ParentTable.TableName = relatedRow.Table.Name Then
                        Me.m_pRows(0).SetParent(relatedRow, relation.Name)
                        bRelationCreated = True
                        Exit For
                    End If
                Next

                'si relation entre ComboRow (m_pRows(0)) et le Package (relatedRow) alors on fixe l'enfant sur Package
                If Not bRelationCreated Then
                    For Each relation In table.ChildRelations
                        If relation.ChildTable.TableName = relatedRow.Table.Name Then
                            relatedRow.SetParent(Me.m_pRows(0), relation.Name)
                            bRelationCreated = True
                            Exit For
                        End If
                    Next
                End If

                'si Package et ComboRow sont liés à un troisième type d'objet
                If Not bRelationCreated Then
                    For Each relation In table.ChildRelations
                        For Each rel As Relation In relation.ChildTable.ParentRelations
                            Dim row As IRow

                            If rel.ParentTable.TableName = relatedRow.Table.Name Then
                                'INPUT & OUTPUT

                                'création de la relation commune parent : Package
                                row = CType(rel.ChildTable, ITable).AddNewRow

                                'création de la relation Child: ComboRow (m_pRows(0)) Parent:ComboRowTable
                                For i As Integer = 0 To relation.ChildColumns.Length - 1
                                    row(relation.ChildColumns(i).ColumnName) = Me.m_pRows(0)(relation.ParentColumns(i).ColumnName)
                                Next i

                                'création de la relation Child: ComboRowTable Parent:Package
                                For i As Integer = 0 To rel.ChildColumns.Length - 1
                                    row(rel.ChildColumns(i).ColumnName) = relatedRow(rel.ParentColumns(i).ColumnName)
                                Next i

                                Try
                                    row.Update(False)
                                    ' Marked dirty after the update so that it is still treated as
                                    ' modified afterwards.
                                    row.Dirty = True
                                Catch ex As AppException
                                    Throw ex
                                Catch ex As System.Runtime.InteropServices.COMException
                                    'code 195
                                    If ex.ErrorCode = -2147467259 Then
                                        Throw New AppException("Impossible de créer la relation entre " & relatedRow.Table.Name & " à " & table.TableName & ". Elle existe déjà.")
                                    Else
                                        Throw New AppException(ex)
                                    End If
                                Catch ex As Exception
                                    Throw New AppException(ex)
                                End Try

                                'sortir de la boucle
                                bRelationCreated = True
                                Exit For
                            End If
                        Next
                        If bRelationCreated Then Exit For
                    Next
                End If

                'for ici de toutes manieres, on devrait avoir une relation cree a ce stade
                If bRelationCreated Then
                    ' The related row becomes a new item and is selected, which raises
                    ' OnSelectedIndexChanged and notifies the receivers.
                    Dim item As IComboItem = Me.AddItem(relatedRow)
                    Me.SelectedItem = item
                End If

            Catch ex As AppException
                ' AppException is rethrown as is, so the specific message from the inner block is
                ' not replaced by the generic one below.
                Throw ex
            Catch ex As Exception
                Throw New AppException("Impossible de créer la relation entre " & relatedRow.Table.Name & " à " & table.TableName & ".")
            End Try

        End Sub

        Public Property SelectedCode() As Object
            Get
                'specifications
                ' * si on affiche qu'un élément et que on affiche une colonne de type domaine variable
                '   alors on doit être sur un élément qui ne dispose pas d'une valeur

                Try
                    ' A subtype-filled list with no items has no codes, so the typed text serves
                    ' as the code.
                    If Me.m_pAttributes("filled_from_subtype") = True And Me.Items.Count = 0 Then

                        Return Text

                    ElseIf Me.SelectedItem Is Nothing Then
                        Return Nothing
                    Else
                        Return CType(Me.SelectedItem, IComboItem).Code
                    End If
                Catch
                    Return Nothing
                End Try
            End Get
            Set(ByVal Value As Object)
                ' Setting Nothing leaves the selection unchanged. DBNull falls through and, in a
                ' normal list, selects the null item.
                If Value Is Nothing Then Exit Property

                If Me.m_pAttributes("filled_from_subtype") = True And Me.Items.Count = 0 Then
                    If TypeOf Value Is DBNull Then Exit Property
                    Text = CStr(Value)
                ElseIf Me.Items.Count = 1 And Me.m_pAttributes("select_if_one_item") = True Then
                    'select the only item
                    Dim pEnum As IDictionaryEnumerator = Me.m_pItemCodes.GetEnumerator()
                    If pEnum.MoveNext() Then
                        Dim item As IComboItem = CType(Me.m_pItemCodes(pEnum.Key), IComboItem)
                        SelectedItem = item
                    End If
                Else
                    'select item from value
                    Dim item As IComboItem = CType(Me.m_pItemCodes(Value), IComboItem)
                    If item Is Nothing Then
                        item = CType(Me.m_pItemCodes(DBNull.Value), IComboItem)
                    End If
                    SelectedItem = item
                End If
            End Set
        End Property

        Public Function AddNullItem() As IComboItem
            Dim pComboItem As IComboItem

            'call the binding class with no rows to create a new empty combo item
            pComboItem = CType(Me.m_pBindingItemClasses.BindData(New IRow() {}, ""), IComboItem)

            If Not pComboItem Is Nothing Then
                If pComboItem.Text Is Nothing Then
                    pComboItem.Text = ""
                End If

                ' The null item is keyed by DBNull.Value. Unknown codes and database nulls both
                ' resolve to it.
                pComboItem.Code = DBNull.Value
                ' This checks that the item kept the DBNull code it was given.
                If pComboItem.Code Is Nothing Then
                    Throw New AppException("Le code de la liste déroulante n'est pas correctement défini (voir erreur précédente).", m_pXmlElement)
                End If

                'there's no row
                pComboItem.Data = Nothing

                ' When two items share a code, the later one replaces the earlier one in this
                ' table, but both stay in Items.
                Me.m_pItemCodes.Item(pComboItem.Code) = pComboItem

                'add custom source only if autocomplete mode is on
                If AutoCompleteMode <> AutoCompleteMode.None Then
                    Me.m_pCustomSource.Add(CStr(pComboItem.Text))
                End If

                Me.AddItem(pComboItem)
            End If

            Return pComboItem
        End Function

        Public Function AddItem(ByVal pRow As IRow) As IComboItem Implements IComboBox.AddItem
            Dim pComboItem As IComboItem

            'call the binding class to create a new combo item
            pComboItem = CType(Me.m_pBindingItemClasses.BindData(New IRow() {pRow}, ""), IComboItem)
            If Not pComboItem Is Nothing Then
                If pComboItem.Text Is Nothing Then
                    ' Display text is optional. A missing code is an error because lookups by code
                    ' depend on it.
                    pComboItem.Text = "Erreur - non défini"
                End If
                If pComboItem.Code Is Nothing Then
                    Throw New AppException("Le code de la liste déroulante n'est pas correctement défini (voir erreur précédente).", Me.m_pXmlElement)
                End If

                'store related row
                pComboItem.Data = pRow

                ' Keyed by code so that SelectedCode and UpdateRow can find the item without
                ' scanning Items.
                Me.m_pItemCodes.Item(pComboItem.Code) = pComboItem

                'add custom source only if autocomplete mode is on
                If AutoCompleteMode <> AutoCompleteMode.None Then
                    Me.m_pCustomSource.Add(CStr(pComboItem.Text))
                End If

                'add the combo item to the combo
                Me.AddItem(pComboItem)
            End If

            Return pComboItem
        End Function

        Public Function AddItem(ByVal pComboItem As IComboItem) As Integer Implements IComboBox.AddItem
            Return Me.Items.Add(pComboItem)
        End Function

        Public Sub RemoveItem(ByVal comboItem As IComboItem) Implements IComboBox.RemoveItem
            If comboItem Is Nothing Then Exit Sub

            comboItem.Remove()
        End Sub

        Public Property AlwaysDisabled() As Boolean Implements IComboBox.AlwaysDisabled
            Get
                Return m_bAlwaysDisabled
            End Get
            Set(ByVal Value As Boolean)
                m_bAlwaysDisabled = Value
            End Set
        End Property

        Public Sub RefreshItem(ByVal pComboItem As IComboItem)
            If pComboItem Is Nothing Then Exit Sub

            'if the combo item has a related row but does not have a code...
            If Me.Items.Count = 0 Then Exit Sub

            Dim index As Integer = Me.Items.IndexOf(pComboItem)

            If Not index = -1 Then
                MyBase.RefreshItem(index)
            End If

            'pour le tout premier (apres fin de widget) lorsque le combo a ete repeuple
            'et que son evenement OnSelectedIndexChanged n'a pas encore ete appele pour
            'selectionner un item bien particulier.
            If SelectedItem Is Nothing AndAlso Not Me.m_lastSelectedItem Is Nothing AndAlso API.Data.IsEqual(Me.m_lastSelectedItem.Code, pComboItem.Code) = True Then
                SelectedItem = pComboItem
            End If
        End Sub

        Protected Overrides Sub OnValidated(ByVal e As EventArgs)
            MyBase.OnValidated(e)

            'correction du bug de valeur nulle lorsque l'utilisateur a selectionne une valeur qui n'existe pas dans un combo
            'de type autocompletemode. Dans ce cas (stoppe par la validation sur la propriete Text => CommitEdit(), on
            ' remet la valeur precedente
            If AutoCompleteMode <> AutoCompleteMode.None AndAlso SelectedItem Is Nothing AndAlso Not Me.m_lastSelectedItem Is Nothing Then
                'if none selected because bad edited value
                Text = ""
                SelectedItem = Me.m_lastSelectedItem
            End If
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            'lock while selecting a new one (simultaneous calls)
            'juste car le code existant est parfois rappele deux fois
            If Me.m_bSelectedChanging Then Return

            'sauvegarde l'état de l'application
            Dim enumFormStatus As App.enumFormStatus = App.CurrentFormStatus

            Try
                'specifications
                ' * si combo qui affiche les sous types ( filled_from_subtype = True ) alors le currentFormStatus doit forcer un état consulter pour les chargements d'information
                'sauvegarde de létat de lapplication

                'si le combo est relatif à un sous type forcer le status de l'application en consultation pour ne pas que les combos impactent le changement d'état.
                If Me.m_pAttributes("is_subtype") = True And enumFormStatus = App.enumFormStatus.IsLoading Then
                    App.CurrentFormStatus = App.enumFormStatus.Other
                End If

                MyBase.OnSelectedIndexChanged(e)

                ' Receivers are notified only when the index really moves to a valid item.
                ' m_previousSelectedItem stops a reselection of the same index from resending
                ' data. UnbindData and RefreshSelection reset it to -1 so that the next selection
                ' is always sent.
                If Me.Items.Count > 0 And Not Me.m_previousSelectedItem = SelectedIndex AndAlso SelectedIndex <> -1 Then
                    If TypeOf SelectedItem Is IComboItem Then
                        Me.m_lastSelectedItem = CType(SelectedItem, IComboItem)
                    End If
                    Me.m_previousSelectedItem = SelectedIndex

                    'et on informe les data senders
                    SendDataUnbind()

                    'et pareil pour ce coup ci, retourner les données
                    SendDataBind()
                ElseIf SelectedIndex = -1 And Me.m_pAttributes("send_main_row") = False Then
                    'et on informe les data senders
                    SendDataUnbind()

                    'et pareil pour ce coup ci, retourner les données
                    SendDataBind()
                End If
            Catch ex As Exception
                Throw ex
            Finally
                'BACKUP ETAT ANCIEN DE L'APPLICATION
                App.CurrentFormStatus = enumFormStatus
            End Try
        End Sub

        'autocompletion : sauvegarde les accepts et cancel button pour les modifier afin de ne pas interferer avec la saisie utilisateur
        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            MyBase.OnEnter(e)

            If AutoCompleteMode <> AutoCompleteMode.None Then
                ' While an autocompleting combo has focus, the form's accept and cancel buttons
                ' are taken away and kept. Enter and Escape then act on the completion instead of
                ' the form, and OnLeave puts the buttons back.
                Me.m_pAcceptButton = FindForm.AcceptButton
                Me.m_pCancelButton = FindForm.CancelButton
                FindForm.AcceptButton = Nothing
                FindForm.CancelButton = Nothing
            End If
        End Sub
        'autocompletion : sauvegarde les accepts et cancel button autocompletion
        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            MyBase.OnLeave(e)

            If AutoCompleteMode <> AutoCompleteMode.None Then
                FindForm.AcceptButton = Me.m_pAcceptButton
                FindForm.CancelButton = Me.m_pCancelButton
            End If
        End Sub

        Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
            MyBase.OnDrawItem(e)

            ' A subtype-filled list with no items is drawn in the disabled colours and shows only
            ' its text.
            If Me.m_pAttributes("filled_from_subtype") = True And Me.Items.Count = 0 Then 'si la colonne du item va chercher son domaine sur un soustype et que le soustype nes sera bientot la -> humeur sombre 
                Dim brush As New System.Drawing.SolidBrush(App.BackDisabledColor)
                e.Graphics.FillRectangle(brush, e.Graphics.VisibleClipBounds)
                brush.Dispose()
                brush = New System.Drawing.SolidBrush(App.ForeDisabledColor)
                e.Graphics.DrawString(Text, e.Font, brush, 0, 0)
                brush.Dispose()

            Else
                Dim brush As System.Drawing.SolidBrush
                If Me.Enabled Then
                    brush = New System.Drawing.SolidBrush(e.ForeColor)
                Else
                    brush = New System.Drawing.SolidBrush(App.ForeDisabledColor)
                End If

                e.DrawBackground()

                'elements disabled ?
                If e.Index = -1 Then
                    e.Graphics.DrawString(Text, e.Font, brush, New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))
                ElseIf TypeOf Items(e.Index) Is ComboItem Then
                    Dim pItem As ComboItem = CType(Items(e.Index), ComboItem)
                    e.Graphics.DrawString(CStr(pItem.Text), e.Font, brush, New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))
                Else
                    e.Graphics.DrawString(CStr(Items(e.Index)), e.Font, brush, New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))
                End If

                e.DrawFocusRectangle()
                brush.Dispose()
            End If
        End Sub

        Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
            MyBase.OnEnabledChanged(e)

            ' When disabled, an autocompleting combo switches to a non-editable list and remembers
            ' its mode. When it is enabled again, the editable style and that mode are restored.
            If Not Me.Enabled And Not AutoCompleteMode = AutoCompleteMode.None Then
                Me.m_oldAutoCompleteMode = AutoCompleteMode
                DropDownStyle = ComboBoxStyle.DropDownList
            ElseIf Me.Enabled And Not Me.m_oldAutoCompleteMode = AutoCompleteMode.None Then
                DropDownStyle = ComboBoxStyle.DropDown
                AutoCompleteMode = Me.m_oldAutoCompleteMode
            End If
        End Sub
        ''' <summary>
        ''' The loop ends only because each item's Destroy takes it out of Items. Destroying an item
        ''' that stays in the list would keep this running forever.
        ''' </summary>
        Private Sub Clear()
            If Me.Items.Count = 0 Then Exit Sub

            ' Mono raises SelectedIndexChanged when the selected item is removed: the flag keeps
            ' it from the receivers, which would write the next item into the bound row.
            Me.m_bSelectedChanging = True
            Do While Me.Items.Count > 0
                Dim comboItem As IComboItem = CType(Me.Items(0), IComboItem)
                CType(comboItem, IObject).Destroy()
            Loop
            Me.m_bSelectedChanging = False

            Me.m_pItemCodes.Clear()
            Me.m_pCustomSource.Clear()
        End Sub

        Protected Overridable Sub Fill()
            'fill the combo
            If Me.m_pFillerManager Is Nothing = False Then
                Dim pRows As IRow()

                ' The filler gets the first bound row as context, or Nothing when no rows are
                ' bound.
                If Me.m_pRows Is Nothing OrElse Me.m_pRows.Length = 0 Then
                    pRows = Me.m_pFillerManager.GetRows(Nothing)
                Else
                    pRows = Me.m_pFillerManager.GetRows(CType(Me.m_pRows(0), IRow))
                End If

                'si le combo peuple me sous type et que la collection de Row est à 0 alors on doit vider le combo.
                If Me.m_pAttributes("filled_from_subtype") = True And pRows.Length = 0 Then
                    Me.Clear() 'on videl le combo..
                    Me.DropDownStyle = ComboBoxStyle.Simple 'definition d'un stype qui ne permet pas la saisie par l'utilisateur
                Else
                    'SI LE COMBO EST REMPLI AVEC UN DOMAINE ?
                    If AutoCompleteMode = AutoCompleteMode.None Then
                        DropDownStyle = ComboBoxStyle.DropDownList 'solution defaut : retourner a la non saisie utilisateur
                    Else

                        ' The same collection is kept as the source, so items added afterwards
                        ' also appear in the suggestions.
                        AutoCompleteSource = AutoCompleteSource.CustomSource
                        AutoCompleteCustomSource = Me.m_pCustomSource
                    End If

                    Try
                        'en cas d'autocompletion cf specifications, on ajoute un elemennt null en haut de combo
                        If Me.m_pAttributes("add_null_item") = True Then

                            Me.AddNullItem()
                        End If

                        'Combo simple ajout des elements dans la liste passées par le gestionnaire de remplissage.
                        For Each pRow As IRow In pRows

                            Me.AddItem(pRow)

                        Next
                    Catch ex As AppException
                        App.Trace(ex, App.logSeverity.Error)
                    End Try

                End If
            End If
        End Sub

        ''' <summary>
        ''' After a row operation, reselects a neighbour when the selected row no longer exists. If
        ''' the list is empty, it unbinds instead.
        ''' </summary>
        Private Sub RefreshSelection()
            'dispatch
            If Me.Items.Count = 0 Then
                Me.UnbindData(New IRow() {}, Nothing)
                Exit Sub
            End If


            'remember the previous index
            Dim previousIndex As Integer = Me.m_previousSelectedItem
            ' This is reset before SelectedIndex is set below. Setting the same index again
            ' therefore still passes the selection on to the receivers.
            Me.m_previousSelectedItem = -1

            If Me.m_lastSelectedItem Is Nothing Then Exit Sub

            Dim item As IComboItem = Me.m_lastSelectedItem
            Dim row As Row = item.Data

            'The related row could have been deleted or revoked
            If row Is Nothing OrElse row.RowState = System.Data.DataRowState.Detached OrElse row.RowState = System.Data.DataRowState.Deleted Then
                ' The old index is clamped to the list. For example, a previous index of 5 with 3
                ' items left selects index 2, and -1 or 0 selects index 0.
                If previousIndex <= 0 Then
                    Me.SelectedIndex = 0
                ElseIf previousIndex < Me.Items.Count Then
                    Me.SelectedIndex = previousIndex
                Else
                    Me.SelectedIndex = Me.Items.Count - 1
                End If
            End If
        End Sub

        Protected Sub SendDataUnbind()
            If Not Me.m_pDataSender Is Nothing Then
                Me.m_pDataSender.UnbindData(New IRow() {}, Nothing)
            End If
        End Sub

        Protected Sub SendDataBind()
            If Not Me.m_pDataSender Is Nothing Then
                'handle sub_type case
                If Me.m_pAttributes("is_subtype") = True OrElse Me.m_pAttributes("send_main_row") = True Then
                    Me.m_pDataSender.BindData(Me.m_pRows, "")
                Else
                    Dim pItem As IComboItem = CType(Me.SelectedItem, IComboItem)

                    If pItem Is Nothing Then
                        Me.m_pDataSender.BindData(New IRow() {}, "")
                    Else
                        ' The null item has no row, so its receivers get an array holding one
                        ' Nothing element.
                        Me.m_pDataSender.BindData(New IRow() {pItem.Data}, "")
                    End If
                End If
            End If
        End Sub

        'Initialise le l'IDataSender qui va recevoir les données
        Protected Sub CreateDataSender(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub

            'use the XML helper class to load attributes from DLL (in XML column and controls sections)
            Dim pXML As New XML(pXMLElement)

            'instanciate the class
            Me.m_pDataSender = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)

            'créer le filler 
            If Not Me.m_pDataSender Is Nothing Then
                CType(Me.m_pDataSender, IObject).Create(Me, pXMLElement)
            End If
        End Sub

        'Initialise le gestionnaire de remplissage du combo
        Protected Sub CreateFillerManager(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub

            'use the XML helper class to load attributes from DLL (in XML column and controls sections)
            Dim pXML As New XML(pXMLElement)

            'instanciate the class
            Me.m_pFillerManager = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Filler.IManager)

            'créer le filler 
            If Not Me.m_pFillerManager Is Nothing Then
                CType(Me.m_pFillerManager, IObject).Create(Me, pXMLElement)
            End If
        End Sub

        'Initialise les classes de création des éléments du combo
        Protected Sub CreateBindingItemClasses(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub

            'use the XML helper class to load attributes from DLL (in XML column and controls sections)
            Dim pXML As New XML(pXMLElement)

            'instanciate the class
            Me.m_pBindingItemClasses = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)

            'créer le filler 
            If Not Me.m_pBindingItemClasses Is Nothing Then
                CType(Me.m_pBindingItemClasses, IObject).Create(Me, pXMLElement)
            End If
        End Sub

        'Accesseurs
        Protected ReadOnly Property BindingClass() As IClass
            Get
                ' The parent must implement IClass, or this cast throws.
                Return CType(Me.m_pParent, IClass)
            End Get
        End Property
        Protected ReadOnly Property BindingInfo() As IField
            Get
                Return Me.BindingClass.BindingInfo
            End Get
        End Property

    End Class

End Namespace
