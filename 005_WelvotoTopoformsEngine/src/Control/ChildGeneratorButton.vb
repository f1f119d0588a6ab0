Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Binding
Imports System.Drawing
Imports System.ComponentModel

Namespace Control
''' <summary>
''' Button that, on click, brings the number of child rows under the first bound row into line with
''' counts read from that row's code column. It works over one relation and optionally a second,
''' nested one, where each first-level child gets its own second-level children.
''' </summary>
<ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
Public Class ChildGeneratorButton
    Inherits Button

#Region "Properties"

    ''' <summary>
    ''' Relation looked up by name among the child relations of the bound row's table. OnClick does
    ''' nothing unless this is non-empty.
    ''' </summary>
    Dim m_sLevel1_RelationName As String
    ''' <summary>
    ''' Zero-based position, within the code split by CodeSeparator, of the part that gives the
    ''' first-level child count.
    ''' </summary>
    Dim m_nLevel1_CodeIndex As Integer
    Dim m_sLevel1_ParentColumnName As String
    Dim m_sLevel1_ChildColumnName As String
    ''' <summary>
    ''' Column that receives each new child's sequence number (1, 2, 3, ...). When left empty, no
    ''' such column is written.
    ''' </summary>
    Dim m_sLevel1_ChildIncrementColumnName As String = String.Empty
    ''' <summary>
    ''' Prompt shown before surplus children are deleted. When left empty, deletion happens without
    ''' asking.
    ''' </summary>
    Dim m_sLevel1_DeleteMessage As String = String.Empty

    ''' <summary>
    ''' Empty by default, so the second level is skipped unless a relation name is set.
    ''' </summary>
    Dim m_sLevel2_RelationName As String = String.Empty
    Dim m_nLevel2_CodeIndex As Integer
    Dim m_sLevel2_ParentColumnName As String
    Dim m_sLevel2_ChildColumnName As String
    Dim m_sLevel2_ChildIncrementColumnName As String = String.Empty
    Dim m_sLevel2_DeleteMessage As String = String.Empty
    ''' <summary>
    ''' Separator and column that OnClick reads from the first bound row to derive both child
    ''' counts.
    ''' </summary>
    Dim m_sCodeSeparator As String
    Dim m_sCodeColumnName As String


    <Description("Level1_RelationName"), Category("ChildGenerator")> _
    Property Level1_RelationName() As String
        Get
            Level1_RelationName = m_sLevel1_RelationName
        End Get
        Set(ByVal Value As String)
            m_sLevel1_RelationName = Value
        End Set
    End Property

    <Description("Level1_ParentColumnName"), Category("ChildGenerator")> _
    Property Level1_ParentColumnName() As String
        Get
            Level1_ParentColumnName = m_sLevel1_ParentColumnName
        End Get
        Set(ByVal Value As String)
            m_sLevel1_ParentColumnName = Value
        End Set
    End Property

    <Description("Level1_ChildColumnName"), Category("ChildGenerator")> _
    Property Level1_ChildColumnName() As String
        Get
            Level1_ChildColumnName = m_sLevel1_ChildColumnName
        End Get
        Set(ByVal Value As String)
            m_sLevel1_ChildColumnName = Value
        End Set
    End Property

    <Description("Level1_CodeIndex"), Category("ChildGenerator")> _
    Property Level1_CodeIndex() As Integer
        Get
            Level1_CodeIndex = m_nLevel1_CodeIndex
        End Get
        Set(ByVal Value As Integer)
            m_nLevel1_CodeIndex = Value
        End Set
    End Property

    <Description("Level1_ChildIncrementColumnName"), Category("ChildGenerator")> _
    Property Level1_ChildIncrementColumnName() As String
        Get
            Level1_ChildIncrementColumnName = m_sLevel1_ChildIncrementColumnName
        End Get
        Set(ByVal Value As String)
            m_sLevel1_ChildIncrementColumnName = Value
        End Set
    End Property

    <Description("Level1_DeleteMessage"), Category("ChildGenerator")> _
    Property Level1_DeleteMessage() As String
        Get
            Level1_DeleteMessage = m_sLevel1_DeleteMessage
        End Get
        Set(ByVal Value As String)
            m_sLevel1_DeleteMessage = Value
        End Set
    End Property

    <Description("Level2_RelationName"), Category("ChildGenerator")> _
    Property Level2_RelationName() As String
        Get
            Level2_RelationName = m_sLevel2_RelationName
        End Get
        Set(ByVal Value As String)
            m_sLevel2_RelationName = Value
        End Set
    End Property

    <Description("Level2_ParentColumnName"), Category("ChildGenerator")> _
    Property Level2_ParentColumnName() As String
        Get
            Level2_ParentColumnName = m_sLevel2_ParentColumnName
        End Get
        Set(ByVal Value As String)
            m_sLevel2_ParentColumnName = Value
        End Set
    End Property

    <Description("Level2_ChildColumnName"), Category("ChildGenerator")> _
    Property Level2_ChildColumnName() As String
        Get
            Level2_ChildColumnName = m_sLevel2_ChildColumnName
        End Get
        Set(ByVal Value As String)
            m_sLevel2_ChildColumnName = Value
        End Set
    End Property

    <Description("Level2_CodeIndex"), Category("ChildGenerator")> _
    Property Level2_CodeIndex() As Integer
        Get
            Level2_CodeIndex = m_nLevel2_CodeIndex
        End Get
        Set(ByVal Value As Integer)
            m_nLevel2_CodeIndex = Value
        End Set
    End Property

    <Description("Level2_ChildIncrementColumnName"), Category("ChildGenerator")> _
    Property Level2_ChildIncrementColumnName() As String
        Get
            Level2_ChildIncrementColumnName = m_sLevel2_ChildIncrementColumnName
        End Get
        Set(ByVal Value As String)
            m_sLevel2_ChildIncrementColumnName = Value
        End Set
    End Property

    <Description("Level2_DeleteMessage"), Category("ChildGenerator")> _
    Property Level2_DeleteMessage() As String
        Get
            Level2_DeleteMessage = m_sLevel2_DeleteMessage
        End Get
        Set(ByVal Value As String)
            m_sLevel2_DeleteMessage = Value
        End Set
    End Property

    <Description("CodeSeparator"), Category("ChildGenerator")> _
    Property CodeSeparator() As String
        Get
            CodeSeparator = m_sCodeSeparator
        End Get
        Set(ByVal Value As String)
            m_sCodeSeparator = Value
        End Set
    End Property
    <Description("CodeColumnName"), Category("ChildGenerator")> _
    Property CodeColumnName() As String
        Get
            CodeColumnName = m_sCodeColumnName
        End Get
        Set(ByVal Value As String)
            m_sCodeColumnName = Value
        End Set
    End Property

    ''' <summary>
    ''' The only value is None. The Shadows property below hides the inherited Behaviour with this
    ''' narrower type.
    ''' </summary>
    Enum BehaviourType
        None
    End Enum

    <Description("Behaviour"), Category("TopoForms")> _
    Public Shadows Property Behaviour() As BehaviourType
        Get
            Behaviour = m_behaviour
        End Get
        Set(ByVal Value As BehaviourType)
            m_behaviour = Value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

    End Sub
#End Region

#Region "ChildGenerator Generator"

    ''' <summary>
    ''' Runs the whole generation under a wait cursor with App.CancelEvents raised. The Finally
    ''' block restores both on every exit, including the early Exit Sub after a declined prompt or a
    ''' cancelled deletion.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        Cursor.Current = Cursors.WaitCursor
        Try
            ' Only the first bound row is processed, and an empty selection does nothing.
            If Not (m_pRows.Length = 0) Then
                App.CancelEvents = True

                Dim pRow As IRow
                Dim pGeneration() As IRow
                Dim pGenerationLevel2() As IRow
                '***************************
                'Premier Niveau
                '**************************
                If m_sLevel1_RelationName.Length > 0 Then
                    If m_ConfirmMessage.Length > 0 Then
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> Windows.Forms.DialogResult.Yes Then Exit Sub
                    End If
                    ' A null code means a target of zero children, so any existing children are
                    ' removed, after the delete prompt if one is set. Otherwise, with code "3-2",
                    ' separator "-" and index 0, the target is 3.
                    If IsDBNull(m_pRows(0).Item(m_sCodeColumnName)) Then
                        pGeneration = GenerateChildRows(m_pRows(0), m_sLevel1_RelationName, m_sLevel1_ParentColumnName, m_sLevel1_ChildColumnName, 0, m_sLevel1_ChildIncrementColumnName, m_sLevel1_DeleteMessage)
                    Else
                        pGeneration = GenerateChildRows(m_pRows(0), m_sLevel1_RelationName, m_sLevel1_ParentColumnName, m_sLevel1_ChildColumnName, GetChildCount(m_pRows(0).Item(m_sCodeColumnName), m_sCodeSeparator, m_nLevel1_CodeIndex), m_sLevel1_ChildIncrementColumnName, m_sLevel1_DeleteMessage)
                    End If
                    ' Nothing means the user declined the first-level delete prompt, so stop
                    ' before rebinding or showing the info message.
                    If pGeneration Is Nothing Then Exit Sub
                    If m_sLevel2_RelationName.Length > 0 Then
                        ' Each first-level child gets the same second-level count, read from the
                        ' first bound row's code at Level2_CodeIndex. A declined second-level
                        ' prompt only leaves that child unchanged, and the loop goes on.
                        For Each pRow In pGeneration
                            If IsDBNull(m_pRows(0).Item(m_sCodeColumnName)) Then
                                pGenerationLevel2 = GenerateChildRows(pRow, m_sLevel2_RelationName, m_sLevel2_ParentColumnName, m_sLevel2_ChildColumnName, 0, m_sLevel2_ChildIncrementColumnName, m_sLevel2_DeleteMessage)
                            Else
                                pGenerationLevel2 = GenerateChildRows(pRow, m_sLevel2_RelationName, m_sLevel2_ParentColumnName, m_sLevel2_ChildColumnName, GetChildCount(m_pRows(0).Item(m_sCodeColumnName), m_sCodeSeparator, m_nLevel2_CodeIndex), m_sLevel2_ChildIncrementColumnName, m_sLevel2_DeleteMessage)
                            End If


                        Next
                    End If

                    ' Rebinds the bound rows so the form reflects the children just added or
                    ' deleted.
                    If Not (m_pDataSender Is Nothing) Then m_pDataSender.BindData(m_pRows, "")
                    If m_InfoMessage.Length > 0 Then
                        App.InfoMsgBox.Show(m_InfoMessage, modGlobal.ResMan.GetString("INF_OK_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                    End If
                End If

            End If
        Catch ex As AppException
            ' Application errors show their own message, while any other exception is wrapped with
            ' the generic unexpected-error text.
            ex.ShowMsg()

        Catch ex As Exception
            Dim ex2 As New AppException(ex, modGlobal.ResMan.GetString("ERR_UNEXPECTED_ERROR"))
            ex2.ShowMsg()

        Finally
            App.CancelEvents = False
            Cursor.Current = Cursors.Default
        End Try

    End Sub
    ''' <summary>
    ''' Splits the code and parses the part at nIndex with Val, which reads only a leading number:
    ''' "4a" gives 4 and "x" gives 0. An index past the last part also gives 0, for example index 2
    ''' of "3-2".
    ''' </summary>
    Private Function GetChildCount(ByVal sComplexString As String, ByVal sSeparator As String, ByVal nIndex As Integer) As Integer

        Dim pListicStrings() As String
        pListicStrings = Split(sComplexString, sSeparator)
        If nIndex > pListicStrings.Length - 1 Then
            Return 0
        Else


            Return Val(pListicStrings(nIndex))
        End If
    End Function

    ''' <summary>
    ''' Finds the relation named sRelationName on the parent's table and counts the children whose
    ''' child column matches the parent's key. It then adds or deletes rows until the count equals
    ''' sChildNumber. Returns Nothing if the user declines the delete prompt, otherwise the children
    ''' after the change.
    ''' </summary>
    Private Function GenerateChildRows(ByRef pRow As IRow, _
                                 ByVal sRelationName As String, _
                                 ByVal sFieldNameParent As String, _
                                 ByVal sFieldNameChild As String, sChildNumber As Long, Optional ByVal sIncrementColumnField As String = "", Optional sDeleteMessage As String = "") As IRow()

        Dim pTableChild As ITable = Nothing

        Dim pParentTable As ITable = pRow.Table
        Dim nIndex As Long
        Dim asChilds As IRow()
        Dim nChildsCount As Long


        ' The cast requires the row's table to be a DataTable underneath; its ChildRelations are
        ' matched by name.
        For Each rl As DataRelation In CType(pParentTable, DataTable).ChildRelations

            If rl.RelationName = sRelationName Then

                pTableChild = rl.ChildTable

                ' The filter text is built by concatenating the child column name, "=" and the
                ' parent's value.
                asChilds = pTableChild.Select(sFieldNameChild & "=" & pRow.Item(sFieldNameParent), "", -1)
                nChildsCount = asChilds.Length

                If Not (sChildNumber = nChildsCount) Then

                    Dim pRowChild As IRow
                    Dim sMessage As String
                    ' Both branches number new rows from nChildsCount + 1. With 2 existing and a
                    ' target of 5, rows 3, 4 and 5 are added.
                    If sChildNumber > nChildsCount Then
                        If nChildsCount = 0 Then
                            For nIndex = 1 To sChildNumber
                                GenerateChildRow(pTableChild, pRow, sRelationName, sFieldNameParent, sFieldNameChild, sIncrementColumnField, nIndex)
                            Next
                        Else
                            For nIndex = nChildsCount + 1 To sChildNumber
                                GenerateChildRow(pTableChild, pRow, sRelationName, sFieldNameParent, sFieldNameChild, sIncrementColumnField, nIndex)
                            Next
                        End If
                    Else
                        If sChildNumber < nChildsCount Then
                            If sDeleteMessage.Length > 0 Then
                                ' The prompt appends the parent key and the expected and existing
                                ' child counts to the configured message.
                                sMessage = sDeleteMessage + vbCrLf + vbCrLf + "Identifiant objet (champ '" + sFieldNameParent.ToUpper + "'): " & pRow(sFieldNameParent) & vbCrLf & "Nombre d'objets fils attendus: " & sChildNumber & vbCrLf & "Nombre d'objets fils existants: " & nChildsCount
                                If App.InfoMsgBox.Show(sMessage, "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> Windows.Forms.DialogResult.Yes Then Return Nothing
                            End If
                            ' Deletes from the end of the selected list down to the target. With 5
                            ' existing and a target of 2, nIndex runs 5, 4, 3 and removes
                            ' asChilds(4), asChilds(3) and asChilds(2), then stops at 2. Each
                            ' deletion is committed at once with Update(False).
                            For nIndex = nChildsCount To sChildNumber Step -1
                                If nIndex = sChildNumber Then Exit For
                                pRowChild = asChilds(nIndex - 1)
                                pRowChild.Delete()
                                pRowChild.Update(False)
                            Next

                        End If
                    End If

                End If

            End If

        Next

        ' Commits the parent after its children have changed.
        pRow.Update(False)

        ' Re-runs the same filter so the result includes new rows and excludes deleted ones,
        ' passing the target count as the third argument.
        Return pTableChild.Select(sFieldNameChild & "=" & pRow.Item(sFieldNameParent), "", sChildNumber)

    End Function

    ''' <summary>
    ''' Creates one child row linked to pRow. It copies the parent's key into the child column,
    ''' writes nIncrementValue to the increment column when one is named, attaches the parent
    ''' through the relation, and commits the row.
    ''' </summary>
    Private Function GenerateChildRow(ByRef pTableChild As ITable, ByRef pRow As IRow, ByVal sRelationName As String, _
                                ByVal sFieldNameParent As String, _
                                ByVal sFieldNameChild As String, Optional ByVal sIcrementColumnField As String = "", Optional nIncrementValue As Double = -1) As Boolean

        Dim pNewRowChild As IRow = pTableChild.AddNewRow()

        pNewRowChild.Item(sFieldNameChild) = pRow.Item(sFieldNameParent)
        If sIcrementColumnField.Length > 0 Then
            pNewRowChild.Item(sIcrementColumnField) = nIncrementValue
        End If
        pNewRowChild.SetParent(pRow, sRelationName)
        pNewRowChild.Update(False)
        pNewRowChild.ValueUpdated()
        pNewRowChild.AddedInTransaction = False

    End Function

#End Region


End Class
End Namespace
