' Manager sits between a data source and the controls of its owning object: it keeps the current
' array of bound rows and forwards each data request either to one optional data sender or, when
' none was configured, to every entry of a control-binder table. Create must run first, because it
' records the parent and the XML definition, loads the update_on_dirty, update_on_visible and
' refresh_row flags, and builds both helpers from referenced XML nodes. Every forwarding method
' stops after its own row work when no control-binder table exists. UpdateRow wraps the row writes
' in a dataset transaction, and Destroy releases both helpers.
Option Explicit On

Imports Welvoto.Topoforms.Engine.Data

Public Class Manager : Implements IManager


    ' Oggetto proprietario
    Protected m_pParent As IObject

    ' Defintizione della classe nel formato XML
    Protected m_pXmlElement As System.Xml.XmlElement

    ' Attributi standard
    Protected m_pAttributes As New System.Collections.Hashtable

    ''' <summary>
    ''' Optional single receiver built from the data_sender_node reference. When it is set, it alone
    ''' gets every forwarded call and the control binders are bypassed.
    ''' </summary>
    Protected m_pDataSender As IDataReceiver
    ''' <summary>
    ''' Table of binders built from the control_binders_node reference. Each entry's Value is cast
    ''' to IDataReceiver when calls are fanned out. While it is Nothing, every forwarding method
    ''' stops early, even if a data sender exists.
    ''' </summary>
    Protected m_pControlBinders As Collection.Hashtable

    ''' <summary>
    ''' Rows last handed to BindData or BindNewData; UpdateRow, UndoRow, DeleteRow, RefreshRow and
    ''' SetRelated all act on this array. It stays Nothing until the first bind.
    ''' </summary>
    Protected m_pRows() As Data.IRow
#Region "IClass"
    ''' <summary>
    ''' Any failure in these steps is turned into a critical AppException that carries the XML
    ''' element. Binders are built before the data sender; the sender is created with this manager
    ''' as its parent, while the binder table gets the original parent.
    ''' </summary>
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        On Error GoTo ErrorHandler

        ' Trattiene la tabella
        m_pParent = Parent

        ' Mantiene una reference all'elemento XML 
        m_pXmlElement = XMLElement

        ' Each SetAttribute call gets the attribute table, a key, a fallback value and a type
        ' name. UpdateRow and RefreshRow later read these entries through Attribute.
        Dim xmlApi As New API.XML(XMLElement)

        ' Controlla lo stato del row
        xmlApi.SetAttribute(m_pAttributes, "update_on_dirty", True, "boolean")
        xmlApi.SetAttribute(m_pAttributes, "update_on_visible", False, "boolean")
        xmlApi.SetAttribute(m_pAttributes, "refresh_row", True, "boolean")

        ' Crea l'oggetto che manderà i dati ai control senza l'ausilio del ControlBinder
        CreateControlBinders(CType(xmlApi.LoadReferenceTag("control_binders_node", True, False, True), System.Xml.XmlElement))

        CreateDataSender(CType(xmlApi.LoadReferenceTag("data_sender_node", False, False, True), System.Xml.XmlElement))

        Exit Sub
ErrorHandler:
        Throw New API.AppException(ResMan.GetString("ERR_CREATE_OBJECT"), ResMan.GetString("SOURCE_CREATE_OBJECT").Replace("%1", "tfDLLxmlBINDING.Manager.Create"), m_pXmlElement, Err.Number, Err.Description, ErrorLevel.ECRITICAL)
    End Sub
    ''' <summary>
    ''' Releases the binder table first and then the data sender, skipping whichever was never
    ''' created.
    ''' </summary>
    Public Overridable Sub Destroy() Implements IObject.Destroy
        ' Distrugge il column binder
        If Not m_pControlBinders Is Nothing Then m_pControlBinders.Destroy()
        If Not m_pDataSender Is Nothing Then DirectCast(m_pDataSender, IObject).Destroy()
    End Sub
#End Region

#Region "IOBJECT"
    ''' <summary>
    ''' Always returns an empty string, so a manager has no identifier of its own.
    ''' </summary>
    ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Returns the fallback for a missing key, and also for any exception during the lookup; for
    ''' example, a Nothing name makes Hashtable.Contains throw, and the caller gets the fallback
    ''' value.
    ''' </summary>
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If m_pAttributes.Contains(Name) = False Then
                    Return [default]
                Else
                    Return m_pAttributes(Name)
                End If
            Catch
                Return [default]
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reaches the workspace through the parent, and only if the parent implements IDataObject;
    ''' otherwise the result is Nothing, and UpdateRow's dataset calls would fail.
    ''' </summary>
    ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If (Not TypeOf m_pParent Is Data.IDataObject) Then Return Nothing
            Return DirectCast(m_pParent, Data.IDataObject).Workspace
        End Get
    End Property


#End Region

#Region "IDataHandler"
    ''' <summary>
    ''' The rows are stored before the binder check, so GetBindedRows and UpdateRow see them even
    ''' when nothing gets notified. The result is always Nothing.
    ''' </summary>
    Public Overridable Overloads Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements IDataReceiver.BindData
        ' Assegna la RICHIESTA di rowset
        m_pRows = pRows

        ' Non fa nulla se non ce uno column binder
        If m_pControlBinders Is Nothing Then Return Nothing

        ' Ora itera per tutti i binder e bindda il primo row in caso sia un rowset
        If Not (m_pDataSender Is Nothing) Then
            m_pDataSender.BindData(pRows)
        Else
            With m_pControlBinders.GetEnumerator
                While .MoveNext
                    With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                        .BindData(pRows)
                    End With
                End While
            End With
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same routing as BindData, but calls BindNewData on the sender or on each binder.
    ''' </summary>
    Public Overridable Overloads Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements IDataReceiver.BindNewData
        ' Assegna la RICHIESTA di rowset
        m_pRows = pRows

        ' Non fa nulla se non ce uno column binder
        If m_pControlBinders Is Nothing Then Return Nothing

        ' Ora itera per tutti i binder e bindda il primo row in caso sia un rowset
        If Not (m_pDataSender Is Nothing) Then
            m_pDataSender.BindNewData(pRows)
        Else
            With m_pControlBinders.GetEnumerator
                While .MoveNext
                    With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                        .BindNewData(pRows)
                    End With
                End While
            End With
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the bind methods, this leaves m_pRows unchanged; it only forwards the rows and the
    ''' transaction action.
    ''' </summary>
    Public Overridable Overloads Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As transactionAction) Implements IDataReceiver.UnbindData

        ' Non fa nulla se non ce uno column binder
        If m_pControlBinders Is Nothing Then Exit Sub

        ' Ora itera per tutti i binder e bindda il primo row in caso sia un rowset
        If Not (m_pDataSender Is Nothing) Then
            m_pDataSender.UnbindData(pRows, eTransaction)
        Else
            With m_pControlBinders.GetEnumerator
                While .MoveNext
                    With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                        .UnbindData(pRows, eTransaction)
                    End With
                End While
            End With
        End If

    End Sub

    ''' <summary>
    ''' cancel is both input and output: if the caller passes True, the rows are still written but
    ''' the sender or binders are skipped. It becomes True when a row update fails or when a
    ''' receiver cancels. A transaction is opened on the table of the first stored row.
    ''' </summary>
    Public Overridable Sub UpdateRow(ByRef cancel As Boolean) Implements IDataReceiver.UpdateRow

        Dim pRow As IRow = Nothing
        Dim bSuccess As Boolean = True

        Try
            ' Se ce almeno un rowset...
            If Not m_pRows Is Nothing Then
                If m_pRows.Length > 0 Then
                    pRow = m_pRows(0)
                    ' Utilizzare una transazione separata per l'aggiornamento di ogni riga senza documento
                    Try
                        ' If opening the transaction throws, bSuccess stays False: no row is
                        ' written, and no commit or rollback is attempted later, but the receivers
                        ' are still notified.
                        WorkSpace.Dataset.BeginTransaction(pRow.Table)
                    Catch ae As API.AppException
                        bSuccess = False
                    Catch ex As Exception
                        bSuccess = False
                    End Try
                    If bSuccess Then
                        For Each pRow In m_pRows
                            ' Se la tabella non è visibile, fa il roll back
                            If Attribute("update_on_visible", True) AndAlso (Not CType(Me.m_pParent, System.Windows.Forms.Control).Visible Or CType(Me.m_pParent, System.Windows.Forms.Control).Parent Is Nothing) Then
                                pRow.Undo()
                                Continue For
                            End If
                            ' Se il dato non e' modificato, lo aggiorna solo se in modalita dirty
                            If pRow.Dirty = True OrElse Not Attribute("update_on_dirty", False) Then
                                If pRow.Update(Not Attribute("update_on_dirty", False)) = False Then  ' In caso di errore...rollback!
                                    WorkSpace.Dataset.RollbackTransaction(pRow.Table)
                                    cancel = True
                                    Exit For
                                End If
                            ElseIf CType(pRow, System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then
                                pRow.Dirty = True
                                If pRow.Update(False) = False Then  ' In caso di errore...rollback!
                                    WorkSpace.Dataset.RollbackTransaction(pRow.Table)
                                    cancel = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If


            ' Non fa nulla se non ce uno column binder
            If Not m_pControlBinders Is Nothing AndAlso Not cancel Then
                If Not m_pDataSender Is Nothing Then
                    m_pDataSender.UpdateRow(cancel)
                Else
                    With m_pControlBinders.GetEnumerator
                        While .MoveNext
                            With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                                .UpdateRow(cancel)
                                ' The first receiver that sets cancel stops the remaining binders
                                ' from being updated.
                                If cancel = True Then Exit While
                            End With
                        End While
                    End With

                End If
            End If

            ' The condition is true only when the transaction was begun and at least one row
            ' existed.
            If bSuccess And Not pRow Is Nothing Then
                Workspace.Dataset.CommitTransaction(pRow.Table)
            End If
        Catch appEx As API.AppException
            If bSuccess And Not pRow Is Nothing Then
                Workspace.Dataset.RollbackTransaction(pRow.Table)
            End If
            Throw appEx
        Catch exc As Exception
            If bSuccess And Not pRow Is Nothing Then
                Workspace.Dataset.RollbackTransaction(pRow.Table)
            End If
            Throw exc
        End Try
    End Sub

    ''' <summary>
    ''' Discards the pending edits on every stored row before telling the receivers to undo. Unlike
    ''' UpdateRow, this runs no transaction.
    ''' </summary>
    Public Overridable Sub UndoRow() Implements IDataReceiver.UndoRow
        Dim pRow As IRow
        If Not m_pRows Is Nothing Then
            If m_pRows.Length > 0 Then
                For Each pRow In m_pRows
                    pRow.Undo()
                Next
            End If
        End If


        ' Non fa nulla se non ce uno column binder
        If m_pControlBinders Is Nothing Then Exit Sub
        If Not m_pDataSender Is Nothing Then
            m_pDataSender.UndoRow()
        Else
            With DirectCast(m_pControlBinders, IEnumerable).GetEnumerator
                While .MoveNext
                    With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                        .UndoRow()
                    End With
                End While
            End With

        End If

    End Sub

    ''' <summary>
    ''' Row insertion is not handled here: this raises an assertion failure through the trace
    ''' listeners and then throws.
    ''' </summary>
    Public Overridable Sub AddRow() Implements IDataReceiver.AddRow
        Trace.Assert(False)
        Throw New System.NotSupportedException
    End Sub

    Public Overridable Sub CopyRow(ByVal pRowToCopy As IRow) Implements IDataReceiver.CopyRow
        Trace.Assert(False)
        Throw New System.NotSupportedException
    End Sub

    ''' <summary>
    ''' Deletes each stored row locally without notifying the sender or the binders. Nothing inside
    ''' the loop sets cancel, so the check only matters when the caller passes True, which skips
    ''' every deletion.
    ''' </summary>
    Public Overridable Sub DeleteRow(ByRef cancel As Boolean) Implements IDataReceiver.DeleteRow
        If Not m_pRows Is Nothing Then
            If m_pRows.Length > 0 Then
                For Each pRow As IRow In m_pRows
                    If cancel Then Exit For
                    pRow.Delete()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Controlled by the refresh_row attribute. Each row is undone before Refresh, so local edits
    ''' are discarded rather than merged with reloaded values. Any error is rethrown as a critical
    ''' AppException.
    ''' </summary>
    Public Sub RefreshRow() Implements IDataReceiver.RefreshRow
        On Error GoTo ErrorHandler
        If Not Attribute("refresh_row") Then Exit Sub
        Dim pRow As IRow
        If Not m_pRows Is Nothing Then
            If m_pRows.Length > 0 Then
                For Each pRow In m_pRows
                    ' Taking away all updates and eventually reload from Server
                    pRow.Undo()
                    pRow.Refresh()
                Next
            End If
        End If


        ' Non fa nulla se non ce uno column binder
        If m_pControlBinders Is Nothing Then Exit Sub
        If Not m_pDataSender Is Nothing Then
            m_pDataSender.RefreshRow()
        Else

            With DirectCast(m_pControlBinders, IEnumerable).GetEnumerator
                While .MoveNext
                    With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                        .RefreshRow()
                    End With
                End While
            End With

        End If


        Exit Sub
ErrorHandler:
        Throw New API.AppException(ResMan.GetString("ERR_REFRESH_ROW"), ResMan.GetString("SOURCE_REFRESH_ROW").Replace("%1", "Binding.Manager.RefreshRow"), m_pXmlElement, Err.Number, Err.Description, ErrorLevel.ECRITICAL)
    End Sub

    ''' <summary>
    ''' Queries the receivers only when propagate is True on entry. With several binders, o keeps
    ''' the value from the last binder that was asked; once a binder sets propagate to False, the
    ''' later ones are skipped. The result is Nothing when no receiver was asked.
    ''' </summary>
    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IDataReceiver.GetInfoRow
        Dim o As Object = Nothing
        If Not (m_pControlBinders Is Nothing) Then
            If propagate Then
                If Not m_pDataSender Is Nothing Then
                    o = Me.m_pDataSender.GetInfoRow(name, propagate, params)
                Else


                    With m_pControlBinders.GetEnumerator
                        While .MoveNext
                            With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                                If propagate Then o = .GetInfoRow(name, propagate, params)
                            End With
                        End While
                    End With

                End If
            End If
        End If
        Return o

    End Function

    ''' <summary>
    ''' Left empty: Locate and AddToSelection do nothing in this class.
    ''' </summary>
    Public Sub Locate() Implements IDataReceiver.Locate
    End Sub

    Public Sub AddToSelection() Implements IDataReceiver.AddToSelection
    End Sub

    ''' <summary>
    ''' relatedRow is ignored here; the receivers are simply rebound to the rows already stored.
    ''' </summary>
    Public Overridable Sub SetRelated(ByVal relatedRow As IRow) Implements IDataReceiver.SetRelated
        ' Non fa nulla se non ce uno column binder
        If m_pControlBinders Is Nothing Then Exit Sub
        ' Ora itera per tutti i binder e bindda il primo row in caso sia un rowset
        If Not (m_pDataSender Is Nothing) Then
            m_pDataSender.BindData(m_pRows)
        Else
            With m_pControlBinders.GetEnumerator
                While .MoveNext
                    With DirectCast(DirectCast(.Current, System.Collections.DictionaryEntry).Value, IDataReceiver)
                        .BindData(m_pRows)
                    End With
                End While
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored array itself, not a copy, so changing its elements changes what this
    ''' manager operates on.
    ''' </summary>
    Public Function GetBindedRows() As Data.IRow() Implements IDataReceiver.GetBindedRows
        Return m_pRows
    End Function
#End Region

    ''' <summary>
    ''' Does nothing when the node reference is absent. If CreateInstance yields Nothing, calls fall
    ''' back to the binder table.
    ''' </summary>
    Protected Sub CreateDataSender(ByVal pXMLElement As System.Xml.XmlElement)
        If pXMLElement Is Nothing Then Exit Sub
        Dim xmlApi As New API.XML(pXMLElement)

        ' Legge l'assembly e la classe dal tag
        Me.m_pDataSender = CType(xmlApi.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)

        ' Se ha istanziato la classe...creaza il row manager
        If Not m_pDataSender Is Nothing Then
            DirectCast(Me.m_pDataSender, IObject).Create(Me, pXMLElement)
        End If
    End Sub

    ''' <summary>
    ''' The binder table is created with the owning object as its parent, not with this manager; a
    ''' missing node leaves m_pControlBinders as Nothing, which disables all forwarding.
    ''' </summary>
    Protected Sub CreateControlBinders(ByVal pXMLElement As System.Xml.XmlElement)
        If pXMLElement Is Nothing Then Exit Sub
        Dim xmlApi As New API.XML(pXMLElement)

        ' Legge l'assembly e la classe dal tag
        Me.m_pControlBinders = CType(xmlApi.CreateInstance("assembly_name", "class_name", Nothing), Collection.Hashtable)

        ' Se ha istanziato la classe...creaza il row manager
        If Not Me.m_pControlBinders Is Nothing Then
            m_pControlBinders.Create(m_pParent, pXMLElement)
        End If
    End Sub
End Class
