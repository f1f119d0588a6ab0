Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Data

Imports System.Collections

Namespace Data
    ''' <summary>
    ''' Orders diagnostic rows by DT_OBSERVATION, earliest first, so after Array.Sort the most
    ''' recent row is last.
    ''' </summary>
    Public Class DiagnosticRowCompare
        Implements IComparer

        'LHS : left hand side
        'RHS : right hand side
        Function Compare(ByVal row1 As Object, ByVal row2 As Object) As Integer Implements IComparer.Compare
            Dim rowLHS As IRow
            Dim rowRHS As IRow

            ' If either argument is not an IRow, no branch returns and the function yields
            ' Integer's default 0, treating the pair as equal.
            If TypeOf (row1) Is IRow And TypeOf (row2) Is IRow Then
                rowLHS = row1
                rowRHS = row2
                '************VALEUR DTOBSERVATION
                'Une date nulle est classée avant toute date renseignée
                If TypeOf rowLHS.Item("DT_OBSERVATION") Is DBNull OrElse TypeOf rowRHS.Item("DT_OBSERVATION") Is DBNull Then
                    Return (TypeOf rowRHS.Item("DT_OBSERVATION") Is DBNull).CompareTo(TypeOf rowLHS.Item("DT_OBSERVATION") Is DBNull)
                End If
                'Si la date rowLHS = date rowRHS =>renvoie = 0
                If rowRHS.Item("DT_OBSERVATION") = rowLHS.Item("DT_OBSERVATION") Then
                    Return 0
                    'Si la date rowLHS < date rowRHS =>renvoie = -1
                ElseIf rowRHS.Item("DT_OBSERVATION") > rowLHS.Item("DT_OBSERVATION") Then
                    Return -1
                    'Si la date rowLHS > date rowRHS =>renvoie = 1
                ElseIf rowRHS.Item("DT_OBSERVATION") < rowLHS.Item("DT_OBSERVATION") Then
                    Return 1
                End If
            End If
        End Function
    End Class

    '** Once an observation is sorted, calculate the value for the observation
    Public Class UpdateStatut
        Implements IValueGenerator
        ' Ex: <Value name="UPDATE_STATUT" type="UpdateStatut" on_update_only="true" relation="REL_ARBRE_DIAGNOSTIC"/>

        ' Variables
        Protected m_pParent As IObject
        Protected m_pxmlElement As System.Xml.XmlElement
        Protected m_pAttributes As Collections.Hashtable = New Collections.Hashtable


        '----------
        '-- Create
        '----------
        Public Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Create
            ' Parent and xml node
            m_pParent = Parent
            m_pxmlElement = XMLElement

            '-- Read general Values settings
            ' Default
            With New Welvoto.Topoforms.Engine.API.XML(XMLElement)
                .SetAttribute(m_pAttributes, "on_update_only", False, "empty")
            End With
        End Sub
        '-----------
        '-- Destroy
        '-----------
        Public Sub Destroy() Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Destroy
            ' Do nothing
        End Sub

        '------------
        '-- Identifier
        '------------
        ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Identifier
            Get
                ' Return the Values identifier 
                If m_pAttributes.Contains("identifier") Then
                    Return m_pAttributes("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property
        '------------
        '-- Attribute
        '------------
        ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Attribute
            Get
                Try
                    If m_pAttributes.Contains(Name) Then
                        Return m_pAttributes.Item(Name)
                    Else
                        Return [default]
                    End If
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        '--------------
        '-- Workspace
        '--------------
        Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.Workspace
            Get
                ' Return the current workspace if function
                ' is called from a dataobject 
                ' Otherwise return nothing, it can happen
                If (m_pParent Is Nothing OrElse Not TypeOf (m_pParent) Is IDataObject) Then
                    Return Nothing
                Else
                    Return CType(m_pParent, IDataObject).Workspace
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sets the tree's status from its most recent diagnostic. 20 is written when
        ''' STADE_DEVELOP, ETAT_PHYSIOLOGIQUE and FORME are all filled. The later checks then
        ''' overwrite it with 22, so their order decides the result. When no check applies, the
        ''' column keeps its previous value.
        ''' </summary>
        Public Sub SetValue( _
            ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, _
            ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub


            Dim ChildrenCharpenteTab As Welvoto.Topoforms.Engine.Data.IRow()
            Dim ChildrenEtatTab As Welvoto.Topoforms.Engine.Data.IRow()
            Dim rowSort As DiagnosticRowCompare
            Dim rowDiagnostic As Welvoto.Topoforms.Engine.Data.IRow
            Dim sRelationDiagnostic As String = CType(m_pAttributes("relation"), String)
            ChildrenCharpenteTab = row.GetChildRows("REL_ARBRE_DIAGNOSTIC")

            If Not ChildrenCharpenteTab Is Nothing Then
                ' With no diagnostic rows, the status is left unchanged and the row is not marked
                ' dirty.
                If ChildrenCharpenteTab.Length = 0 Then Exit Sub
                'On retrie le tableau en fonction de la date d'observation
                rowSort = New DiagnosticRowCompare
                ' The array returned by GetChildRows is sorted in place; the last element is then
                ' the latest observation.
                Array.Sort(ChildrenCharpenteTab, rowSort)

                'On récupere la ligne de diagnostic la + récente
                rowDiagnostic = ChildrenCharpenteTab(ChildrenCharpenteTab.Length - 1)

                If Not TypeOf rowDiagnostic.Item("STADE_DEVELOP") Is DBNull And Not TypeOf rowDiagnostic.Item("ETAT_PHYSIOLOGIQUE") Is DBNull And Not TypeOf rowDiagnostic.Item("FORME") Is DBNull Then
                    row.Item(column.ColumnName) = 20
                End If

                ' Each code is compared only after its DBNull test, since a late-bound = with
                ' DBNull raises an exception.
                If Not TypeOf rowDiagnostic.Item("FORME") Is DBNull Then
                    If rowDiagnostic.Item("FORME") = 62 Then 'ou forme = coupe
                        row.Item(column.ColumnName) = 22
                    End If
                End If

                If Not TypeOf rowDiagnostic.Item("STADE_DEVELOP") Is DBNull Then
                    If rowDiagnostic.Item("STADE_DEVELOP") = 68 Then 'ou stade de develop = mort
                        row.Item(column.ColumnName) = 22
                    End If

                End If

                'Recup les relations entre diagnostic et etat
                ChildrenEtatTab = rowDiagnostic.GetChildRows("REL_DIAGNOSTIC_ETAT")
                If Not ChildrenEtatTab Is Nothing Then
                    If ChildrenEtatTab.Length > 0 Then
                        ' Only the first state row is inspected, so which one counts depends on
                        ' the order GetChildRows returns.
                        If Not TypeOf ChildrenEtatTab(0).Item("CHARPENTE") Is DBNull Then 'SI CHARPENTE renseignée, alors statut = 22 (Cas diagnostic à chaque visite)
                            row.Item(column.ColumnName) = 22
                        End If
                    End If
                End If

                Welvoto.Topoforms.Engine.App.Trace("Column " & column.ColumnName & " modified : " & row.Item(column.ColumnName))
                row.Dirty = True 'on force la modification de la ligne pour que la valeur soit écrite dans la base de données (passage par triggerUpdate).


            End If

        End Sub

    End Class

End Namespace
