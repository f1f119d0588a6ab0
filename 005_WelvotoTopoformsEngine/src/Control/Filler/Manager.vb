' Merges the rows of several configured row requests into one reference control. Create reads two
' referenced XML nodes: a collection of fillers, built with the parent passed in, and an optional
' trigger, built by reflection with this manager as its parent. Create must run before GetRows,
' CreateRow or Destroy, since those use m_pFillers without a null check. GetRows has two paths.
' With no source row and a trigger present, it asks only the trigger. Otherwise it concatenates
' what each filler returns.
Option Explicit On
Option Strict On

Imports System.Xml

Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Collection
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Tool

Namespace Control.Filler

    Public Class Manager
        Implements IManager

        Protected m_pParent As IObject
        Protected m_pXmlElement As XmlElement
        Protected m_pAttributes As New System.Collections.Hashtable
        Protected m_pFillers As Collection.Hashtable
        ''' <summary>
        ''' Optional. It stays Nothing when no trigger node exists or when reflection yields
        ''' Nothing, and GetRows then always takes the filler path.
        ''' </summary>
        Protected m_pTrigger As IRowRequest

        ''' <summary>
        ''' Looks in the attributes for "identifier" first, then "name", and only then falls back to
        ''' the XML tag name, which needs Create to have stored an element.
        ''' </summary>
        Public ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes("name"))
                Else
                    Return m_pXmlElement.Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gives back the default both for a missing key and for a failed lookup; a Nothing name
        ''' makes Hashtable.Contains throw, which is caught here.
        ''' </summary>
        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    If m_pAttributes.Contains(Name) Then
                        Return m_pAttributes(Name)
                    Else
                        Return [default]
                    End If
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            Dim _API As New XML(XMLElement)

            m_pFillers = New Collection.Hashtable
            ' The fillers receive this manager's parent, not the manager itself, unlike the
            ' trigger built in CreateTrigger.
            m_pFillers.Create(Parent, CType(_API.LoadReferenceTag("fillers_node", False, False, True), XmlElement))

            ' Fillers are loaded before the trigger, so the trigger's own Create runs while the
            ' fillers already exist.
            CreateTrigger(CType(_API.LoadReferenceTag("trigger_node", False, False, True), XmlElement))
        End Sub

        Public Sub Destroy() Implements IObject.Destroy
            ' Décharger le dictionary des registres.
            m_pFillers.Destroy()

            ' Décharger le déclancheur.
            If m_pTrigger IsNot Nothing Then m_pTrigger.Destroy()
        End Sub

        Public ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
            Get
                ' S'assurer que le Parent est un Object de données.
                If m_pParent Is Nothing OrElse (Not TypeOf m_pParent Is IDataObject) Then Return Nothing
                Return CType(m_pParent, IDataObject).Workspace
            End Get
        End Property

        ''' <summary>
        ''' Takes only the first merged row, so the result depends on the order in which the fillers
        ''' are enumerated.
        ''' </summary>
        Public Function GetRow(ByVal pRow As IRow) As IRow Implements IReferenceControl.GetRow
            Dim _Rows() As IRow = GetRows(pRow)
            If _Rows.Length > 0 Then Return _Rows(0)
            Return Nothing
        End Function

        ''' <summary>
        ''' Any exception is turned into an empty array, so a failing filler cannot be told apart
        ''' from one that returned no rows.
        ''' </summary>
        Public Overridable Function GetRows(ByVal pRow As IRow) As IRow() Implements IReferenceControl.GetRows
            Try
                If pRow Is Nothing AndAlso m_pTrigger IsNot Nothing Then
                    Return m_pTrigger.GetRows(Nothing)
                Else
                    ' An upper bound of -1 gives a zero-length array, so the first ReDim starts
                    ' from Length 0.
                    Dim _Rows(-1) As IRow
                    With m_pFillers
                        If .Count = 0 Then Return New IRow() {}
                        Dim _Filler As IRowRequest
                        Dim _Entry As DictionaryEntry
                        Dim _rows2() As IRow = Nothing, lIndex As Int32 = 0
                        For Each _Entry In m_pFillers
                            ' Entries that do not implement IRowRequest are skipped silently.
                            If TypeOf _Entry.Value Is IRowRequest Then
                                _Filler = CType(_Entry.Value, IRowRequest)
                                _rows2 = _Filler.GetRows(pRow)
                                If _rows2.Length > 0 Then
                                    ' Appends at the current length. With fillers giving 2 then 3
                                    ' rows, the first pass resizes to bounds 0..1 and copies at 0.
                                    ' The second resizes to 0..4 and copies at 2, for 5 rows in
                                    ' all.
                                    lIndex = _Rows.Length 'upperbound+1
                                    ReDim Preserve _Rows(lIndex + _rows2.Length - 1)
                                    Array.Copy(_rows2, 0, _Rows, lIndex, _rows2.Length)
                                End If
                            End If
                        Next
                    End With
                    Return _Rows
                End If
            Catch
                Return New IRow() {}
            End Try
        End Function

        ''' <summary>
        ''' Asks the fillers in turn and returns the first non-Nothing row; later fillers are not
        ''' called once one succeeds, and any exception yields Nothing.
        ''' </summary>
        Public Function CreateRow(ByVal pRow As IRow) As IRow Implements IControl.CreateRow
            Try
                With m_pFillers
                    If .Count = 0 Then Return Nothing
                    Dim _Filler As IRowRequest
                    Dim _Entry As DictionaryEntry
                    Dim _rows() As IRow = New IRow() {}, _Row As IRow = Nothing, lIndex As Int32 = 0
                    For Each _Entry In m_pFillers
                        If TypeOf _Entry.Value Is IRowRequest Then
                            _Filler = CType(_Entry.Value, IRowRequest)
                            _Row = _Filler.CreateRow(pRow)
                            If _Row IsNot Nothing Then Return _Row
                        End If
                    Next
                End With
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Function

        Public Sub UpdateRelation(ByVal pRow1 As IRow, ByVal pRow2 As IRow) Implements IControl.UpdateRelation
        End Sub

#Region "Class Loading"

        ''' <summary>
        ''' A cast failure from CType, when the created object is not an IRowRequest, is not caught
        ''' here and propagates out of Create.
        ''' </summary>
        Protected Sub CreateTrigger(ByVal pXMLElement As XmlElement)
            ' Vérifier qu'un élément décrit le déclancheur.
            If pXMLElement Is Nothing Then Exit Sub

            ' Créer une nouvelle interface.
            Dim _API As New XML(pXMLElement)

            ' Créer un nouvel objet représentant l'interface.
            m_pTrigger = CType(_API.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

            ' Vérifier que l'objet est valide.
            If m_pTrigger IsNot Nothing Then m_pTrigger.Create(Me, pXMLElement)
        End Sub

#End Region

    End Class

End Namespace
