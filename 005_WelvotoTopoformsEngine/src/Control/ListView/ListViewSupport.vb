' Supporting types for the list view: an item comparer, header types built from XML, a binder list
' and a binder that produce sub-items, and a context menu. ColumnHeaders walks the child elements
' of its node, creates each header by assembly_name and class_name, calls its Create and adds it
' to the owning list's Columns. SubListItemClasses holds binders and returns one sub-item per
' binder from BindData and BindNewData. SubListItemClass makes a fresh sub-item on each BindData
' and attaches one binding type per binder class. ContextMenu keeps its XML-built items apart from
' the shown MenuItems and refills the latter on each Populate.
Option Explicit On

Imports System.Xml
Imports Welvoto.Topoforms.Engine.Control.Menu

Namespace Control.ListView

#Region "Listview Item Comparer"

    ''' <summary>
    ''' Sorter installed by the list view as ListViewItemSorter. It defaults to column 0 ascending,
    ''' and the list changes column and order through the two properties between Sort calls.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements IComparer

        Private m_sortOrder As SortOrder = SortOrder.Ascending
        Private m_sortColumn As Integer = 0

        Public Sub New()
            MyBase.New()
            m_sortColumn = 0
        End Sub

        Public Sub New(ByVal column As Integer, ByVal sortOrder As SortOrder)
            MyBase.New()
            m_sortColumn = column
            m_sortOrder = sortOrder
        End Sub

        ''' <summary>
        ''' The kind of comparison is picked for each pair of texts: dates if both are dates,
        ''' numbers if both are numeric, otherwise ordinal. Example: "apple" against "Banana"
        ''' compares ordinally, so "Banana" (B is 66) sorts before "apple" (a is 97). If either item
        ''' has no sub-item at the sort column, the indexer throws and the fallback compares
        ''' SortText, where the missing text is empty; an item lacking the column then sorts before
        ''' one reading "abc".
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim returnVal As Integer

            'Try to compare as dates

            Try
                Dim textX As String = CType(x, ListViewItem).SubItems(m_sortColumn).Text 'puede produci error a menos que dentro del try
                Dim textY As String = CType(y, ListViewItem).SubItems(m_sortColumn).Text 'puede produci error a menos que dentro del try

                ' IsDate and IsNumeric, like DateTime.Parse, follow the current culture, so the
                ' same texts can sort differently under another culture.
                If IsDate(textX) And IsDate(textY) Then
                    returnVal = DateTime.Compare(DateTime.Parse(textX), DateTime.Parse(textY))
                ElseIf IsNumeric(textX) And IsNumeric(textY) Then
                    ' CDec reads the text with the current culture's separators, as IsNumeric does.
                    ' "12.5" against "3" compares 12.5 with 3 and sorts after it,
                    ' whereas ordinal comparison would put "12.5" first.
                    returnVal = Decimal.Compare(CDec(textX), CDec(textY))
                Else
                    returnVal = [String].CompareOrdinal(textX, textY)
                End If
            Catch ex As Exception
                'Just compare as ordinal strings
                returnVal = [String].CompareOrdinal(SortText(x), SortText(y))
            End Try

            'Determine whether the sort order is descending	

            If m_sortOrder = SortOrder.Descending Then
                ' Descending simply negates the ascending result.
                returnVal = returnVal * (-1)
            End If

            Return returnVal
        End Function

        ''' <summary>
        ''' Returns the empty string when the column index lies outside the sub-items, including a
        ''' negative index, so the fallback never throws on a missing column.
        ''' </summary>
        Private Function SortText(ByVal item As Object) As String
            Dim subItems As ListViewItem.ListViewSubItemCollection = CType(item, ListViewItem).SubItems
            If m_sortColumn >= 0 AndAlso m_sortColumn < subItems.Count Then Return subItems(m_sortColumn).Text
            Return String.Empty
        End Function

        ''' <summary>
        ''' ColumnClick toggles this value and then calls Sort.
        ''' </summary>
        Public Property sortOrder() As SortOrder
            Get
                Return m_sortOrder
            End Get
            Set(ByVal Value As SortOrder)
                m_sortOrder = Value
            End Set
        End Property

        Public Property sortColumn() As Integer
            Get
                Return m_sortColumn
            End Get
            Set(ByVal Value As Integer)
                m_sortColumn = Value
            End Set
        End Property
    End Class

#End Region

#Region "Columnas de ListView"

    '-----------------------------------------------
    '  ColumnHeaders para los ListView del Topoforms
    '-----------------------------------------------
    Public Class ColumnHeaders
        Inherits System.Windows.Forms.ListView.ColumnHeaderCollection
        Implements IObject

#Region "Miembros Privados"

        ''' <summary>
        ''' Parent given to Create. CreateColumnHeader casts it to a Windows Forms ListView and adds
        ''' the headers to its Columns, so Create must receive a list view.
        ''' </summary>
        Protected m_pParent As IObject
        Protected m_pxmlElement As XmlElement
        ''' <summary>
        ''' Identifier reads the identifier and name entries from here before falling back to the
        ''' XML element's name.
        ''' </summary>
        Protected m_pAttributes As New Hashtable

#End Region

#Region "Constructor de la Case"

        '---------------------------------------------------------
        '  Construye una nueva instancia por defecto de ColumnHeaders
        '---------------------------------------------------------
        Public Sub New(ByVal owner As ListView)
            ' The owner passed here should be the same list that Create later receives as Parent,
            ' since headers are added through the parent's Columns; ListView.CreateColumnHeaders
            ' passes itself for both.
            MyBase.New(owner)
        End Sub

#End Region

#Region "Métodos Públicos"

        '-----------------------------------------
        '   Inicializa
        '-----------------------------------------

        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create

            'inicializa los miembros privados
            m_pParent = Parent
            ' Headers are created right away, so each Create call appends another full set of
            ' columns.
            m_pxmlElement = XMLElement

            'Cargar las columnas del listview
            CreateColumnHeaders()
        End Sub


        '----------------------------------------
        '   Finaliza
        '----------------------------------------
        Public Overridable Sub Destroy() Implements IObject.Destroy
            While Count > 0 'Debido a que cada vez que se elimina el item 0 los demás pasan a ser el 0 
                If TypeOf Item(0) Is IObject Then
                    CType(Me.Item(0), IObject).Destroy()
                End If

                ' Removing through this collection removes the column from the owning list, after
                ' that column's own Destroy has run, so after Destroy the list has no columns.
                RemoveAt(0)
            End While
        End Sub


        '---------------------------------------------------
        '   Retorna Identificador
        '---------------------------------------------------
        Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes("name"))
                Else
                    ' Without a matching attribute, the element's tag name is used, which requires
                    ' Create to have run first.
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property


        '--------------------------------------------------------------
        '	Retorna el valor del atributo solicitado
        '---------------------------------------------------------------
        Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                ' An absent key, or a lookup that throws such as for a null Name, gives
                ' [default].
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

#End Region

#Region "Métodos Privados"

        '-------------------------------------------------------
        '  Crea las columnas de los listviews
        '-------------------------------------------------------
        Private Sub CreateColumnHeaders()


            ' An element with no children yields no columns.
            If (Not m_pxmlElement.HasChildNodes) Then Exit Sub

            Dim node As XmlNode
            Dim pxml As New API.XML(Nothing)

            ' Only element nodes become columns, in document order, so comments and whitespace are
            ' ignored and the XML order sets the column order.
            For Each node In m_pxmlElement.ChildNodes
                If (node.NodeType = XmlNodeType.Element) Then
                    CreateColumnHeader(CType(node, XmlElement))
                End If
            Next

        End Sub

        '--------------------------------------------
        '   Crea una columna
        '--------------------------------------------
        Private Sub CreateColumnHeader(ByVal element As XmlElement)

            ' The header instance comes from the element's assembly_name and class_name; a class
            ' that cannot be created gives Nothing and the element is skipped. Its Create gets
            ' this collection as parent, not the list.
            If element Is Nothing Then Exit Sub

            Dim header As IObject
            Dim pxml As New API.XML(element)

            header = CType(pxml.CreateInstance("assembly_name", "class_name", Nothing), IObject)
            If header Is Nothing Then Exit Sub
            header.Create(Me, element)
            ' The created object must derive from the Windows Forms ColumnHeader, as ColumnHeader
            ' below does, or the cast throws.
            CType(m_pParent, System.Windows.Forms.ListView).Columns.Add(CType(header, System.Windows.Forms.ColumnHeader))
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Column header configured from its XML element: caption, alignment and width.
    ''' </summary>
    Public Class ColumnHeader
        Inherits System.Windows.Forms.ColumnHeader
        Implements IObject

#Region "Miembros Privados"
        Protected m_pParent As IObject
        Protected m_pxmlElement As XmlElement
        Protected m_pAttributes As New Hashtable
#End Region

#Region "Constructor de la Case"

        '---------------------------------------------------------
        '  Construye una nueva instancia por defecto de ColumnHeader
        '---------------------------------------------------------
        Public Sub New()
        End Sub

#End Region

#Region "Métodos Públicos"

        '-----------------------------------------
        '   Inicializa
        '-----------------------------------------
        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
            'inicializa los miembros privados
            m_pParent = Parent
            m_pxmlElement = XMLElement

            ' Iniciar los datos leyendo el XML que lo caracteriza

            Dim pXML As New API.XML(XMLElement)

            ' text_align is the only one of the three tags with a fallback, "Left", so an element
            ' without it gives a left-aligned column.
            Me.Text = CStr(pXML.LoadTag("text", "string", True, False, True, Nothing))
            ' LoadType turns the alignment string into a HorizontalAlignment member; for example,
            ' "Right" gives HorizontalAlignment.Right.
            Me.TextAlign = CType(pXML.LoadType(GetType(HorizontalAlignment), CStr(pXML.LoadTag("text_align", "string", False, False, True, "Left"))), HorizontalAlignment)
            ' A width of 0 hides the column; ListView.BindData then sorts on column 1 when the
            ' first column is hidden this way.
            Me.Width = CInt(pXML.LoadTag("width", "long", True, False, True, Nothing))

        End Sub


        '----------------------------------------
        '   Finaliza
        '----------------------------------------
        Public Overridable Sub Destroy() Implements IObject.Destroy
        End Sub


        '---------------------------------------------------
        '   Retorna Identificador
        '---------------------------------------------------
        Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return CStr(m_pAttributes("identifier"))
                ElseIf m_pAttributes.Contains("name") Then
                    Return CStr(m_pAttributes("name"))
                Else
                    ' Same fallback order as ColumnHeaders.Identifier, and it likewise needs
                    ' Create to have run.
                    Return m_pxmlElement.Name
                End If
            End Get
        End Property


        '--------------------------------------------------------------
        '	Retorna el valor del atributo solicitado
        '---------------------------------------------------------------
        Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                ' An absent key, or a lookup that throws such as one with a null Name, falls back
                ' to [default].
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

#End Region

    End Class

    '-----------------------------------------------
    '  SubListItemClasses para los ListView del Topoforms
    '-----------------------------------------------
    Public Class SubListItemClasses
        Inherits Collection.ArrayList
        Implements Binding.IDataReceiver

#Region "Miembros Privados"

        ''' <summary>
        ''' Owner whose workspace Workspace returns when it is an IDataObject.
        ''' </summary>
        Protected m_parent As IObject
        Protected m_xmlElement As XmlElement
        Protected m_attributes As New Hashtable
#End Region

#Region "Constructor de la case"


        '---------------------------------------------------------
        '  Construye una nueva instancia por defecto de SubListItemClasses
        '---------------------------------------------------------
        Public Sub New()
            ' Entries are binders, and each must cast to both IBinder and IDataReceiver for the
            ' forwarding methods below.
            MyBase.New()
        End Sub

#End Region

#Region "Propiedades Públicas"
        '-----------------------------------------
        '   Retorna el Workspace de la clase SubListItemClasses
        '---------------------------------------
        Public ReadOnly Property Workspace() As Data.IWorkspace Implements Binding.IDataReceiver.Workspace
            Get
                If (m_parent Is Nothing) OrElse (Not TypeOf m_parent Is Data.IDataObject) Then
                    Return Nothing
                Else
                    Return CType(m_parent, Data.IDataObject).Workspace
                End If
            End Get
        End Property

#End Region

#Region "Métodos Públicos"

        '----------------------------------
        '   Carga los datos en la fila seleccionada
        '---------------------------------------
        Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData

            'propaga los datos a los controles ligados
            If (pRows Is Nothing) OrElse (pRows.Length = 0) OrElse (Me.Count = 0) Then Return New ListViewItem.ListViewSubItem() {}
            ' With no rows or no binders, the result is an empty ListViewSubItem array. Otherwise
            ' it holds one sub-item per binder, in list order, each from that binder's BindData
            ' over all rows; three binders give an array of length 3. Any exception, including a
            ' failed cast, discards the partial array and returns an empty one.
            Try
                Dim i As Integer
                Dim subListItems(Me.Count - 1) As ListViewItem.ListViewSubItem
                Dim subListBinderClass As Binding.Control.IBinder

                For i = 0 To Count - 1
                    subListBinderClass = CType(Me.Item(i), Binding.Control.IBinder)
                    ' Each binder's result must be a ListViewSubItem or Nothing, else the cast
                    ' throws and the empty array is returned.
                    subListItems(i) = CType(CType(subListBinderClass, Binding.IDataReceiver).BindData(pRows, ""), ListViewItem.ListViewSubItem)
                Next

                Return subListItems
            Catch ex As API.AppException
                Return New ListViewItem.ListViewSubItem() {}
            Catch e As Exception
                Return New ListViewItem.ListViewSubItem() {}
            End Try
        End Function

        '----------------------------------
        '   Importamos datos cargados durante el proceso de importación
        '---------------------------------------
        Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData

            'propaga los datos a los controles ligados
            If (pRows Is Nothing) OrElse (pRows.Length = 0) OrElse (Me.Count = 0) Then Return New ListViewItem.ListViewSubItem() {}
            ' Same shape as BindData, built through each binder's BindNewData instead.
            Try
                Dim i As Integer
                Dim subListItems(Me.Count - 1) As ListViewItem.ListViewSubItem
                Dim subListBinderClass As Binding.Control.IBinder

                For i = 0 To Count - 1
                    subListBinderClass = CType(Me.Item(i), Binding.Control.IBinder)
                    subListItems(i) = CType(CType(subListBinderClass, Binding.IDataReceiver).BindNewData(pRows), ListViewItem.ListViewSubItem)
                Next

                Return subListItems
            Catch ex As API.AppException
                Return New ListViewItem.ListViewSubItem() {}
            Catch e As Exception
                Return New ListViewItem.ListViewSubItem() {}
            End Try
        End Function

        ''' <summary>
        ''' Every binder is unbound with the same arguments; an entry that is not an IBinder makes
        ''' the loop throw.
        ''' </summary>
        Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                CType(subListBinderClass, Binding.IDataReceiver).UnbindData(pRows, eTransaction)
            Next
        End Sub

        '---------------------------------------------------
        '  Actualiza la Clase Binder en la fila que tenga seleccionada
        '  Devuelve el valor de la cancelación
        '---------------------------------------------------
        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
            ' The loop stops as soon as a binder sets cancel, and no binder runs if cancel is
            ' already True on entry. Example: with three binders where the second sets cancel, the
            ' third is not updated.
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                If cancel Then Exit For
                CType(subListBinderClass, Binding.IDataReceiver).UpdateRow(cancel)
            Next
        End Sub

        '---------------------------------------------------
        '  Desbloquea los datos en la fila que tenga seleccionada
        '---------------------------------------------------
        Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
            ' Forwarded to every binder; there is no cancel flag to stop early.
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                CType(subListBinderClass, Binding.IDataReceiver).UndoRow()
            Next
        End Sub

        '---------------------------------------------------
        '  Realiza una transacción de adición de fila a la Tabla ligada
        '---------------------------------------------------
        Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                CType(subListBinderClass, Binding.IDataReceiver).AddRow()
            Next
        End Sub

        '---------------------------------------------------
        '  Realiza una transacción de adición de fila de clase a la Tabla ligada haciendo
        '  una copia de la fila pasada como parámetro
        '---------------------------------------------------
        Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Binding.IDataReceiver.CopyRow
            ' The same source row is passed to every binder.
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                CType(subListBinderClass, Binding.IDataReceiver).CopyRow(pRowToCopy)
            Next
        End Sub

        '---------------------------------------------------
        '  Realiza una transacción de borrado de fila a la Tabla ligada
        '  Devuelve el valor de la cancelación
        '---------------------------------------------------
        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
            ' Stops early on cancel exactly as UpdateRow does.
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                If cancel Then Exit For
                CType(subListBinderClass, Binding.IDataReceiver).DeleteRow(cancel)
            Next
        End Sub

        '---------------------------------------------------
        ' Refresca los datos
        '---------------------------------------------------
        Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                CType(subListBinderClass, Binding.IDataReceiver).RefreshRow()
            Next
        End Sub

        '---------------------------------------------------
        '   Devuelve un objeto de bajo-nivel para este binder
        '---------------------------------------------------
        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow
            ' Binders are asked in order until one sets propagate to False, and the last answer
            ' received is returned. With propagate False on entry, or with no binders, the result
            ' is Nothing. Example: the first binder returns X and clears propagate, so X comes
            ' back and the rest are skipped.
            GetInfoRow = Nothing

            Dim subListBinderClass As Binding.Control.IBinder
            For Each subListBinderClass In Me
                If Not propagate Then Exit For
                GetInfoRow = CType(subListBinderClass, Binding.IDataReceiver).GetInfoRow(name, propagate, params)
            Next
        End Function


        '---------------------------------------------------
        '   Localiza la fila ligada al binder
        '---------------------------------------------------
        Public Sub Locate() Implements Binding.IDataReceiver.Locate
        End Sub

        '-----------------------------------
        '   Lleva las filas ligadas a este binder a la selección
        '-------------------------------------
        Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection
        End Sub

        Public Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Binding.IDataReceiver.SetRelated
        End Sub

        Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
            ' Returns Nothing rather than an empty array.
            Return Nothing
        End Function

#End Region


    End Class

#End Region

    ''' <summary>
    ''' Binder whose BindData yields a new sub-item object, named by its sub_item_assembly_name and
    ''' sub_item_class_name attributes, carrying one binding type per binder class.
    ''' </summary>
    Public Class SubListItemClass
        Inherits Binding.Control.Binder
        Implements ISubListItemClass

#Region "Miembros Privados"

        '---------------------------------------------------------
        '   Datos del proceso de carga
        '---------------------------------------------------------
        Protected m_rowRequest As Tool.IRowRequest

#End Region

#Region "Constructor de la Clase"

        '---------------------------------------------------------
        '  Construye una nueva instancia por defecto de la clase
        '---------------------------------------------------------
        Public Sub New()
            MyBase.New()
            ' The inherited m_pAttributes is replaced by a fresh table before Create fills it.
            m_pAttributes = New Hashtable
        End Sub


#End Region

#Region "Métodos Públicos"

        '---------------------------------------------------------
        '   Inicializa
        '---------------------------------------------------------
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            Dim pXML As New API.XML(XMLElement)

            ' Both sub_item attributes are stored before MyBase.Create runs; GetBindingObject
            ' reads them on each BindData.
            pXML.SetAttribute(m_pAttributes, "sub_item_assembly_name", Nothing, "empty")
            pXML.SetAttribute(m_pAttributes, "sub_item_class_name", Nothing, "empty")

            MyBase.Create(Parent, XMLElement)

            ' The request-row node is optional; without it, m_rowRequest stays Nothing and Destroy
            ' skips it.
            CreateRequestRow(CType(pXML.LoadReferenceTag("request_row_node", False, False, True), XmlElement))
        End Sub

        '---------------------------------------------------------
        '   Finaliza
        '---------------------------------------------------------
        Public Overrides Sub Destroy()
            ' Base teardown runs before the request row is destroyed.
            MyBase.Destroy()

            If Not m_rowRequest Is Nothing Then CType(m_rowRequest, IObject).Destroy()
        End Sub

        '---------------------------------------------------------
        '  Carga los datos en la fila seleccionada, los datos se
        '  cargan a través de la lista de Binders asociados a la Clase
        '---------------------------------------------------
        Public Overrides Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object
            'Vemos si se pueden propagar los datos a los controles ligados
            If m_pBinderClasses Is Nothing Then Exit Function

            ' Descargamos el binding previo
            UnbindData(Nothing, Nothing)

            'Creamos the Binding Object
            Dim objBinding As Object = GetBindingObject()
            'Hay que tener en cuenta que no puede haber binding sin parent
            If objBinding Is Nothing Then Exit Function
            ' Reaching this point needs binder classes and a created sub-item; otherwise Exit
            ' Function returns Nothing. Any previous binding was dropped first by UnbindData,
            ' whose transaction argument Nothing is the enum's zero value.
            Try

                Dim bc As Binding.Class.IClass
                Dim bo As Binding.Type.IObject
                ' For each binder class, a binding type is created on the sub-item, bound to all
                ' rows, then attached with AddBinderType, called late-bound because objBinding is
                ' an Object. An exception stops the loop but the sub-item is still returned; with
                ' three classes where the second throws, it carries only the first binding type.
                For Each bc In m_pBinderClasses
                    bo = bc.CreateBindingType(objBinding)
                    CType(bo, Binding.IDataReceiver).BindData(pRows, "")
                    objBinding.AddBinderType(bo)
                Next
            Catch ex As API.AppException
                Return objBinding
            Catch e As Exception
                Return objBinding
            End Try

            Return objBinding
        End Function

        Public Overrides ReadOnly Property RowClassName() As String
            Get
                ' Read from the row_class_name attribute; Nothing when absent.
                Return CStr(Me.Attribute("row_class_name", Nothing))
            End Get
        End Property

        Public ReadOnly Property ClassRow(ByVal row As Data.IRow) As Data.Hierarchic.IObjectClassRow Implements ISubListItemClass.ClassRow
            Get
                Throw New System.NotImplementedException("SubListItemClass.ClassRow")
            End Get
        End Property

        Public ReadOnly Property ChildClasses(ByVal row As Data.IRow) As Data.IRow() Implements ISubListItemClass.ChildClasses
            Get
                Throw New System.NotImplementedException("SubListItemClass.ChildClasses")
            End Get
        End Property

#End Region

#Region "Métodos Privados"

        '----------------------------------------------------------
        ' Obtiene el objeto a cargar según el objeto padre
        '----------------------------------------------------------
        Protected Overrides Function GetBindingObject() As Object
            Dim subItem As ISubListItem
            ' A fresh sub-item on each call; Nothing when the named class cannot be created. Its
            ' Create receives this binder and the binder's own XML element.
            subItem = CType(Welvoto.Topoforms.Engine.API.Assembly.CreateInstance(CStr(Me.Attribute("sub_item_assembly_name", Nothing)), CStr(Me.Attribute("sub_item_class_name", Nothing)), Nothing), ISubListItem)
            If subItem Is Nothing Then Return Nothing

            subItem.Create(Me, Me.m_pXmlElement)
            Return subItem
        End Function

        '-----------------------------------------------
        '   Crea la fila petición
        '-----------------------------------------------
        Protected Sub CreateRequestRow(ByVal xmlElement As XmlElement)
            ' Optional node; the instance comes from its assembly_name and class_name and is
            ' created with this binder as parent.
            If xmlElement Is Nothing Then Exit Sub

            Dim pxml As New API.XML(xmlElement)
            m_rowRequest = CType(pxml.CreateInstance("assembly_name", "class_name", Nothing), Tool.IRowRequest)
            If Not m_rowRequest Is Nothing Then
                CType(m_rowRequest, IObject).Create(Me, xmlElement)
            End If
        End Sub

#End Region

    End Class

End Namespace

Namespace Control.Menu
    ''' <summary>
    ''' Context menu whose entries are created once from the child elements of its XML node and
    ''' copied into MenuItems by Populate; binding only records the first row.
    ''' </summary>
    Public Class ContextMenu
        Inherits System.Windows.Forms.ContextMenu
        Implements IMenu

#Region "Miembros Privados"

        Protected m_pParent As IObject
        Protected m_pXmlElement As XmlElement
        Protected m_pAttributes As New Hashtable
        ''' <summary>
        ''' First row of the last BindData or BindNewData; UnbindData clears it.
        ''' </summary>
        Protected m_pRow As Data.IRow
        ''' <summary>
        ''' Objects built from the XML in Create, kept apart from MenuItems, which Populate refills
        ''' from them.
        ''' </summary>
        Protected m_menuItems As ArrayList

#End Region

#Region "Constructor de la Clase"

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region "Métodos Públicos"

        '---------------------------------------------------------
        ' Inicializa
        '---------------------------------------------------------
        Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
            'Cargamos los datos de inicialización
            m_pParent = Parent
            m_pXmlElement = XMLElement

            ' Iniciar los datos leyendo el XML que lo caracteriza
            Dim pXML As New API.XML(XMLElement)
            ' waiting_text is stored before the items are created.
            pXML.SetAttribute(m_pAttributes, "waiting_text", Nothing, "empty")

            CreateMenuItems()
        End Sub

        ''' <summary>
        ''' Every entry must implement IObject. This destroys the built objects, not the shown
        ''' MenuItems.
        ''' </summary>
        Public Sub Destroy() Implements IObject.Destroy
            If Not m_menuItems Is Nothing Then
                Dim item As IObject
                For Each item In m_menuItems
                    item.Destroy()
                Next
            End If
        End Sub

        Public ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    ' An absent name, or a lookup that throws, yields [default].
                    If m_pAttributes.Contains(Name) = False Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ReadOnly Property Workspace() As Data.IWorkspace Implements IMenu.Workspace
            Get
                If (m_pParent Is Nothing) OrElse (Not TypeOf m_pParent Is Data.IDataObject) Then
                    Return Nothing
                Else
                    Return CType(m_pParent, Data.IDataObject).Workspace
                End If
            End Get
        End Property

#Region "Binding"

        Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData
            ' Each pass destroys the first shown item, so the loop ends only when each IMenuItem's
            ' Destroy takes it out of MenuItems. Every shown item must implement IMenuItem.
            While Me.MenuItems.Count > 0
                CType(Me.MenuItems(0), IMenuItem).Destroy()
            End While
            m_pRow = Nothing
        End Sub

        Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
            UnbindData(Nothing, Nothing)
            ' Only the first row is kept. The shown items are gone after UnbindData until the next
            ' Populate.
            If pRows Is Nothing OrElse pRows.Length = 0 Then m_pRow = Nothing Else m_pRow = pRows(0)
            Return Nothing
        End Function

        Public Function BindNewData(ByVal pRows() As Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData
            UnbindData(Nothing, Nothing)
            If pRows Is Nothing OrElse pRows.Length = 0 Then m_pRow = Nothing Else m_pRow = pRows(0)
            Return Nothing
        End Function

        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
        End Sub

        Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
        End Sub

        Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
        End Sub

        Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Binding.IDataReceiver.CopyRow
        End Sub

        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
        End Sub

        Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
        End Sub

        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow
            Return Nothing
        End Function

        Public Sub Locate() Implements Binding.IDataReceiver.Locate
        End Sub

        Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection
        End Sub

        Public Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Binding.IDataReceiver.SetRelated
        End Sub

        Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
            Return Nothing
        End Function

#End Region

        Public Sub Populate(ByVal linkedControl As IControlItem) Implements Menu.IMenu.Populate
            Dim item As IObject

            ' Clear detaches the shown items without destroying them, unlike UnbindData.
            Me.MenuItems.Clear()

            For Each item In m_menuItems
                ' An entry that is both a MenuItem and an IMenuItem regenerates itself for the
                ' linked control and is added. An IMenuItems entry contributes an array of items.
                ' Any other entry is skipped, and order follows the XML.
                If TypeOf item Is System.Windows.Forms.MenuItem AndAlso TypeOf item Is IMenuItem Then
                    CType(item, IMenuItem).GenerateMenu(linkedControl)
                    Me.MenuItems.Add(CType(item, System.Windows.Forms.MenuItem))
                ElseIf TypeOf item Is IMenuItems Then
                    Me.MenuItems.AddRange(CType(CType(item, IMenuItems).GetMenuItems(linkedControl), System.Windows.Forms.MenuItem()))
                End If
            Next
        End Sub

        Public Property AlwaysDisabled() As Boolean Implements Menu.IMenu.AlwaysDisabled
            Get
                ' Always False; assignments are ignored.
                Return False
            End Get

            Set(ByVal Value As Boolean)

            End Set
        End Property

        Protected Overridable Function IsFiltered(ByVal pRow As Data.IRow) As Boolean
            Return True
        End Function

        Protected Sub CreateMenuItems()
            Dim item As IObject
            Dim element As XmlElement
            Dim node As XmlNode

            ' The list is created before the null check, so Destroy and Populate always find a
            ' list, even without an XML node.
            m_menuItems = New ArrayList

            If m_pXmlElement Is Nothing Then Return

            ' One XML helper is reused, pointed at each child element in turn.
            Dim pxml As New API.XML(Nothing)

            For Each node In m_pXmlElement.ChildNodes
                If (node.NodeType = XmlNodeType.Element) Then
                    element = CType(node, XmlElement)

                    pxml.XMLElement = element

                    item = CType(pxml.CreateInstance("assembly_name", "class_name", Nothing), IObject)
                    If Not item Is Nothing Then
                        ' Each item's Create receives the menu's own parent rather than the menu;
                        ' instances that cannot be created are skipped.
                        item.Create(m_pParent, element)

                        m_menuItems.Add(item)
                    End If
                End If
            Next

        End Sub

#End Region

    End Class

End Namespace
