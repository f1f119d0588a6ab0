' Builds a table of form-class binders from XML, keyed by row class name, where each value is an
' ArrayList of binders that share that key. Create must run first: it stores the parent and
' element, builds the table from the "forms_node" reference, fills the attribute table, and
' registers this object as a data receiver under its Identifier. Calls that carry rows (BindData,
' BindNewData, UnbindData) look up the list by the first row's type full name and ask each
' binder's IsClassName whether it accepts that row. Calls without rows (AddRow, UndoRow, CopyRow,
' UpdateRow, DeleteRow, RefreshRow, GetInfoRow) fan out to every binder in every list.
' FormClassesDirectory adds binders from every "*_cfg.xml" file in the folder of the loaded
' document.
Imports System.Xml
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Reflection

Imports Welvoto.Topoforms.Engine.Binding

#Region " FormClasses "
Public Class FormClasses
    Inherits System.Collections.Hashtable
    Implements Binding.IDataReceiver

    '=================================================================================
    ' C O L L E C T I O N   M A N A G E M E N T   I N T E R F A C E
    '=================================================================================
    'Generazione di una collezione a partire da un nodo xml
    Protected m_pParent As IObject
    ''' <summary>
    ''' Kept from Create so that Identifier can fall back to the element name and so that
    ''' FormClassesDirectory can find the owner document and its folder.
    ''' </summary>
    Protected m_pXmlElement As XmlElement
    ''' <summary>
    ''' Holds the settings read in Create. Attribute and Identifier read them by key.
    ''' </summary>
    Protected m_pAttributes As New Hashtable


#Region " Create "

    'Creazione
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create

        'Sets Parent 
        '--------------------
        m_pParent = Parent
        ' The parent is stored before CreateCollection runs, because every child binder is created
        ' with m_pParent as its parent.
        m_pXmlElement = XMLElement

        ' The helper wraps this element. Its LoadReferenceTag result is the node whose element
        ' children become the binders.
        Dim xml As New Welvoto.Topoforms.Engine.API.XML(m_pXmlElement)
        'Creazione della collection
        '------------------------------
        CreateCollection(xml.LoadReferenceTag("forms_node", True, False, True))

        ' Every SetAttribute call must come before AddDataReceiver below, because Identifier reads
        ' the "identifier" entry that this line writes.
        xml.SetAttribute(m_pAttributes, "identifier", Nothing, "empty")
        xml.SetAttribute(m_pAttributes, "always_validate_on_update", False, "boolean") ' come attributo dell'oggetto perche' varia da app ad app
        xml.SetAttribute(m_pAttributes, "validate_on_node_change", True, "boolean")
        xml.SetAttribute(m_pAttributes, "back_enabled_color", System.Drawing.SystemColors.Window.ToString(), "empty")
        xml.SetAttribute(m_pAttributes, "back_disabled_color", System.Drawing.SystemColors.InactiveBorder.ToString(), "empty")
        xml.SetAttribute(m_pAttributes, "fore_disabled_color", System.Drawing.SystemColors.GrayText.ToString(), "empty")
        xml.SetAttribute(m_pAttributes, "flash_repeat", 4, "empty")
        xml.SetAttribute(m_pAttributes, "flash_interval", 300, "empty")
        xml.SetAttribute(m_pAttributes, "selectable_layer", False, "boolean")
        xml.SetAttribute(m_pAttributes, "synchronize_layer", False, "boolean")
        xml.SetAttribute(m_pAttributes, "application_name", "TopoForms", "empty")
        xml.SetAttribute(m_pAttributes, "document_path", String.Empty, "empty")
        xml.SetAttribute(m_pAttributes, "buffer_factor", 10, "empty")
        xml.SetAttribute(m_pAttributes, "minimum_zoom_scale", 0, "empty")
        xml.SetAttribute(m_pAttributes, "edit_mode", False, "empty")
        xml.SetAttribute(m_pAttributes, "open_form_on_create", False, "empty")
        xml.SetAttribute(m_pAttributes, "modal_form_on_create", False, "empty")
        xml.SetAttribute(m_pAttributes, "error_message_type", 0, "empty")
        xml.SetAttribute(m_pAttributes, "show_navigator_max_msg", True, "boolean")

        xml.SetAttribute(m_pAttributes, "search_in_domain", False, "empty")

        xml.SetAttribute(m_pAttributes, "log_debug", False, "empty")


        xml.SetAttribute(m_pAttributes, "can_change_thematic", False, "empty")

        'Aggiunta nella collezione dei receivers
        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver(Identifier, Me)

    End Sub


#End Region

#Region " Destroy "

    ''' <summary>
    ''' Destroys every binder in every list, then empties each list and finally the table itself.
    ''' The table is cleared only after the loop, so the Hashtable is not changed while it is being
    ''' enumerated.
    ''' </summary>
    Public Sub Destroy() Implements IObject.Destroy

        Dim myFormClass As FormClass
        Dim al As ArrayList
        Dim de As DictionaryEntry

        'Distruzione delle collection di forms
        '----------------------------------------
        For Each de In Me
            ' Each value is the ArrayList that CreateCollection stored under a row class name.
            al = de.Value
            For Each myFormClass In al
                myFormClass.Destroy()
            Next
            al.Clear()
        Next
        Me.Clear()

    End Sub

#End Region

#Region " Properties "

    'Accessorie
    '----------

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            ' Returns the stored value when the key is present. It returns the caller's default
            ' when the key is missing or when the lookup throws.
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Falls back in order: the "identifier" attribute, then "name", then the XML element's own
    ''' name. For example, an element with neither entry gives its tag name, such as "forms".
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier

        Get

            If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
            If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
            Return m_pXmlElement.Name

        End Get

    End Property 'Identifier

#End Region

#Region " FirstFocus "

    ''' <summary>
    ''' Does nothing here. The interface is met without any positioning behaviour.
    ''' </summary>
    Public Sub Locate() Implements IDataReceiver.Locate


    End Sub

#End Region

#Region " Add To Selection "

    Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection

    End Sub

#End Region

#Region "SET RELATED"
    Public Sub SetRelated(ByVal relatedRow As Welvoto.Topoforms.Engine.Data.IRow) Implements Binding.IDataReceiver.SetRelated

    End Sub

#End Region
    '---------------------------------------------------------
    'IMPLEMENTAZIONE INTERFACCIA DATA RECEIVER
    '---------------------------------------------------------
#Region " BindData "
    ''' <summary>
    ''' Binds only through the first binder that accepts the first row, and returns that binder's
    ''' result. It returns Nothing when there are no rows, when the first row is Nothing, or when no
    ''' binder matches.
    ''' </summary>
    Public Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
        Dim formCls As Object = Nothing
        Dim lstFormClass As System.Collections.ArrayList
        Dim fmClass As FormClass

        ' These guards keep pRows(0) from being read on an empty or null array.
        If pRows Is Nothing Then Return Nothing
        If pRows.Length = 0 Then Return Nothing
        If pRows(0) Is Nothing Then Return Nothing

        ' The lookup succeeds only when some binder's RowClassName equals the row's type full
        ' name. Otherwise Item returns Nothing and the method returns Nothing.
        lstFormClass = Me.Item(pRows(0).GetType.FullName) 'CLASSE ROW


        If Not lstFormClass Is Nothing Then
            For Each fmClass In lstFormClass
                If fmClass.IsClassName(pRows(0)) Then
                    ' The caller's Behaviour argument is not passed on. The binder always receives
                    ' an empty string.
                    formCls = fmClass.BindData(pRows, "")
                    Exit For
                End If
            Next
        End If
        Return formCls
    End Function
#End Region

#Region " BindNewData "

    ''' <summary>
    ''' Follows the same routing as BindData: the first row's type selects the list, and the first
    ''' binder that accepts the row handles it, with a Nothing result when none does.
    ''' </summary>
    Public Function BindNewData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow) As Object Implements Binding.IDataReceiver.BindNewData
        Dim formCls As Object = Nothing
        Dim lstFormClass As System.Collections.ArrayList
        Dim fmClass As FormClass


        If pRows Is Nothing Then Return Nothing
        If pRows.Length = 0 Then Return Nothing
        If pRows(0) Is Nothing Then Return Nothing

        lstFormClass = Me.Item(pRows(0).GetType.FullName) 'CLASSE ROW

        If Not lstFormClass Is Nothing Then
            For Each fmClass In lstFormClass
                If fmClass.IsClassName(pRows(0)) Then
                    formCls = fmClass.BindNewData(pRows)
                    Exit For
                End If
            Next
        End If
        Return formCls
    End Function

#End Region

#Region " UNBIND DATA "

    ''' <summary>
    ''' Unlike BindData, this does not stop at the first match. Every accepting binder for the row
    ''' class is unbound.
    ''' </summary>
    Public Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, _
    ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UnbindData
        Dim lstFormClass As System.Collections.ArrayList
        Dim kvp As DictionaryEntry
        ' A Nothing array means unbind everything. Nothing is passed down to every binder in every
        ' list, with the same transaction action.
        If pRows Is Nothing Then
            Dim fmClass As IFormClass
            For Each kvp In Me
                lstFormClass = CType(kvp.Value, System.Collections.ArrayList)
                For Each fmClass In lstFormClass
                    CType(fmClass, IDataReceiver).UnbindData(Nothing, eTransaction)
                Next
            Next
        ElseIf Not pRows Is Nothing Then
            ' An empty array, or a null first row, returns quietly without unbinding anything.
            If pRows.Length = 0 Then Return
            If pRows(0) Is Nothing Then Return
            lstFormClass = Me.Item(pRows(0).GetType.FullName)
            If Not lstFormClass Is Nothing Then
                Dim fmClass As IFormClass
                For Each fmClass In lstFormClass
                    ' The binder is cast to IBinder only to reach IsClassName. The UnbindData call
                    ' below goes through IDataReceiver.
                    If DirectCast(fmClass, Binding.Control.IBinder).IsClassName(pRows(0)) Then
                        CType(fmClass, IDataReceiver).UnbindData(pRows, eTransaction)
                    End If
                Next
            End If
        End If

    End Sub
#End Region

#Region " UPDATE ROW "
    ''' <summary>
    ''' Cancel is shared ByRef by all binders. As soon as one sets it to True, no further binder is
    ''' updated and the caller sees True.
    ''' </summary>
    Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow

        Dim fmClass As FormClass
        Dim lstFormClass As System.Collections.ArrayList
        Dim kvp As DictionaryEntry

        ' Hashtable enumeration order is not defined, so which row-class lists are visited before
        ' a cancel is not predictable.
        For Each kvp In Me
            If cancel Then
                Exit For
            End If
            ' potrebbero esserci piu' form inclass
            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                If cancel Then
                    Exit For
                End If

                fmClass.UpdateRow(cancel)
            Next


        Next

    End Sub
#End Region

#Region " UNDO ROW "

    ''' <summary>
    ''' Undoes the current row in every binder, with no way to stop part way through.
    ''' </summary>
    Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow

        Dim fmClass As FormClass
        Dim lstFormClass As System.Collections.ArrayList
        Dim kvp As DictionaryEntry

        For Each kvp In Me

            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                fmClass.UndoRow()
            Next

        Next

    End Sub
#End Region

#Region " ADD ROW "
    ''' <summary>
    ''' Asks every binder in every list to add a row, whatever its row class.
    ''' </summary>
    Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
        Dim fmClass As FormClass
        Dim lstFormClass As System.Collections.ArrayList
        Dim kvp As DictionaryEntry

        For Each kvp In Me
            ' potrebbero esserci piu' form inclass
            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                fmClass.AddRow()
            Next
        Next

    End Sub
#End Region

#Region " COPY ROW "
    ''' <summary>
    ''' Passes the same source row to every binder, whatever its row class.
    ''' </summary>
    Public Sub CopyRow(ByVal pRowToCopy As Welvoto.Topoforms.Engine.Data.IRow) Implements Binding.IDataReceiver.CopyRow
        Dim fmClass As FormClass
        Dim lstFormClass As System.Collections.ArrayList
        Dim kvp As DictionaryEntry

        For Each kvp In Me


            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                fmClass.CopyRow(pRowToCopy)
            Next
        Next
    End Sub
#End Region

#Region " DELETE ROW "
    ''' <summary>
    ''' Uses the same cancel protocol as UpdateRow: a binder that sets cancel stops the deletes that
    ''' remain, both within its list and across lists.
    ''' </summary>
    Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow

        Dim fmClass As FormClass
        Dim lstFormClass As System.Collections.ArrayList
        Dim kvp As DictionaryEntry
        For Each kvp In Me

            If cancel Then
                Exit For
            End If

            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                If cancel Then
                    Exit For
                End If

                fmClass.DeleteRow(cancel)
            Next
        Next

    End Sub
#End Region

#Region " REFRESH ROW "
    ''' <summary>
    ''' Binders that are not Visible are skipped, so their shown data is not refreshed by this call.
    ''' </summary>
    Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
        Dim lstFormClass As System.Collections.ArrayList
        Dim fmClass As FormClass
        Dim kvp As DictionaryEntry
        For Each kvp In Me
            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                ' REFRESHED SOLO IF VISIBLE
                If fmClass.Visible Then
                    fmClass.RefreshRow()
                End If
            Next

        Next

    End Sub
#End Region

#Region " GET INFO "
    ''' <summary>
    ''' Each binder's answer overwrites result, so the answer that comes back is from the last
    ''' binder called. For example, suppose the first binder returns "A" and leaves propagate True,
    ''' and the second returns "B" and sets propagate False. Then the result is "B" and no later
    ''' binder is asked.
    ''' </summary>
    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow
        Dim lstFormClass As System.Collections.ArrayList
        Dim fmClass As FormClass
        Dim kvp As DictionaryEntry
        Dim result As Object = Nothing

        For Each kvp In Me
            ' A caller that passes propagate as False gets Nothing without any binder being asked.
            If Not propagate Then Exit For

            lstFormClass = CType(kvp.Value, System.Collections.ArrayList)

            For Each fmClass In lstFormClass
                If Not propagate Then Exit For
                result = fmClass.GetInfoRow(name, propagate, params)
            Next
        Next
        Return result
    End Function
#End Region
#Region " WORKSPACE "

    ''' <summary>
    ''' Returns Nothing when there is no parent or when the parent is not an IDataObject. Otherwise
    ''' it returns the parent's workspace.
    ''' </summary>
    Public ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Binding.IDataReceiver.Workspace
        Get
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Data.IDataObject Then Return Nothing
            Return CType(m_pParent, Data.IDataObject).Workspace
        End Get
    End Property

#End Region

#Region " GetBindedRows "

    ''' <summary>
    ''' Always returns Nothing, so callers cannot get bound rows from this collection.
    ''' </summary>
    Public Function GetBindedRows() As Welvoto.Topoforms.Engine.Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
        Return Nothing
    End Function

#End Region

#Region " Create Support Functions "

    ''' <summary>
    ''' Creates one binder for each element child of the forms node. Text, comment and other node
    ''' types are skipped.
    ''' </summary>
    Protected Sub CreateCollection(ByVal pXmlElement As XmlElement)

        If pXmlElement Is Nothing Then Exit Sub

        ' One helper is reused for every child, with its XMLElement switched for each one.
        Dim xml As New Welvoto.Topoforms.Engine.API.XML(Nothing)
        Dim n As XmlNode
        Dim frmCls As Binding.Control.IBinder
        Dim lstFormClass As ArrayList = Nothing

        For Each n In pXmlElement.ChildNodes
            If n.NodeType = XmlNodeType.Element Then
                xml.XMLElement = n
                '-------------------------------
                'Istanzia un oggetto helper (ancora non inizializzato)
                '-------------------------------
                If Not xml.XMLElement Is Nothing Then
                    'Instanzia il FormClass
                    frmCls = CType(xml.CreateInstance("assembly_name", "class_name", Nothing), Binding.Control.IBinder)

                    ' Children that do not yield an instance are skipped without an error.
                    If Not frmCls Is Nothing Then
                        'Lo aggiunge nella collection 
                        CType(frmCls, IObject).Create(m_pParent, n)

                        'Lo aggiunge nella collection dei formClass
                        lstFormClass = Me.Item(frmCls.RowClassName)
                        If lstFormClass Is Nothing Then
                            lstFormClass = New ArrayList
                            Me.Add(frmCls.RowClassName, lstFormClass)
                        End If

                        ' Each binder is also registered as a data receiver under its own
                        ' Identifier, so it can be reached directly and not only through this
                        ' collection.
                        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver(CType(frmCls, IObject).Identifier, frmCls)
                        lstFormClass.Add(frmCls) ' formClass inside an arraylist

                    End If
                End If
            End If
        Next

    End Sub
#End Region

End Class
#End Region 'FormClasses

#Region " FormClassesDirectory "
''' <summary>
''' Collection of an xml node where formclasses are splitted in many files in the
''' same xml dir of the xml document. 
''' </summary>
''' <remarks></remarks>
Public Class FormClassesDirectory
    Inherits FormClasses

    ''' <summary>
    ''' The base Create runs first, so attributes and the binders of the main document are loaded
    ''' before the files in the folder are added to the same lists.
    ''' </summary>
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
        MyBase.Create(Parent, XMLElement)

        Dim xmlL As New Welvoto.Topoforms.Engine.API.XML(m_pXmlElement)
        Dim sFolder As String
        Dim docName As String
        Dim loadedDocLocalPath As System.Uri
        ' The owner document must be an XmlLineInfoDocument, or this cast throws.
        Dim xmldoc As Welvoto.Topoforms.Engine.API.XmlLineInfoDocument = CType(m_pXmlElement.OwnerDocument, Welvoto.Topoforms.Engine.API.XmlLineInfoDocument)

        ' DocName is preferred. The element's BaseURI is used when DocName is empty.
        If xmldoc.DocName <> String.Empty Then
            docName = xmldoc.DocName
        Else
            docName = m_pXmlElement.BaseURI
        End If

        ' Uri needs an absolute path or URI here. A relative or empty name makes this constructor
        ' throw.
        loadedDocLocalPath = New Uri(docName)
        sFolder = System.IO.Path.GetDirectoryName(loadedDocLocalPath.LocalPath)

        ' Each file in the folder whose name ends in "_cfg.xml" is read.
        Dim myFiles() As String = System.IO.Directory.GetFiles(sFolder, "*_cfg.xml")
        Dim myFile As String
        Dim xmlDocFiles As Welvoto.Topoforms.Engine.API.XmlLineInfoDocument
        Dim xmlDir As Welvoto.Topoforms.Engine.API.XML

        For Each myFile In myFiles
            xmlDocFiles = New Welvoto.Topoforms.Engine.API.XmlLineInfoDocument(myFile)
            ' With the resolver set to Nothing, Load does not fetch external resources such as
            ' DTDs referenced by the file.
            xmlDocFiles.XmlResolver = Nothing
            xmlDocFiles.Load(myFile)
            xmlDir = New Welvoto.Topoforms.Engine.API.XML(xmlDocFiles.DocumentElement)
            ' Each file's own "forms_node" reference is resolved against that file's root element.
            ' A file without one adds nothing.
            Me.CreateCollectionFromDir(xmlDir.LoadReferenceTag("forms_node", True, False, True))
        Next
    End Sub

    ''' <summary>
    ''' Works like CreateCollection, but for a forms node in a separate file. Its binders are merged
    ''' into the existing lists, so one row class can gather binders from several files in the order
    ''' the files are listed.
    ''' </summary>
    Protected Sub CreateCollectionFromDir(ByVal pXmlElement As XmlElement)

        If pXmlElement Is Nothing Then Exit Sub

        Dim xml As New Welvoto.Topoforms.Engine.API.XML(Nothing)
        Dim n As XmlNode
        Dim frmCls As Binding.Control.IBinder
        Dim lstFormClass As ArrayList = Nothing

        For Each n In pXmlElement.ChildNodes
            If n.NodeType = XmlNodeType.Element Then
                ' The helper is retargeted at each element child, and its assembly_name and
                ' class_name attributes decide the instance that is created.
                xml.XMLElement = n
                '-------------------------------
                'Istanzia un oggetto helper (ancora non inizializzato)
                '-------------------------------
                If Not xml.XMLElement Is Nothing Then
                    'Instanzia il FormClass
                    frmCls = CType(xml.CreateInstance("assembly_name", "class_name", Nothing), Binding.Control.IBinder)

                    If Not frmCls Is Nothing Then
                        'Lo aggiunge nella collection 
                        CType(frmCls, IObject).Create(m_pParent, n)

                        'Lo aggiunge nella collection dei formClass
                        lstFormClass = Me.Item(frmCls.RowClassName)
                        If lstFormClass Is Nothing Then
                            lstFormClass = New ArrayList
                            Me.Add(frmCls.RowClassName, lstFormClass)
                        End If

                        ' Registration uses each binder's Identifier, as in CreateCollection.
                        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver(CType(frmCls, IObject).Identifier, frmCls)
                        lstFormClass.Add(frmCls) ' formClass inside an arraylist

                    End If
                End If
            End If
        Next
    End Sub
End Class
#End Region
