Imports System.Xml
Namespace [Class]
#Region "Class Class"
    ''' <exclude />
    ''' <summary>
    ''' <see cref="IClass"/> implementation
    ''' </summary>
    Public Class [Class]
        Implements IClass

#Region "Private Members"

        Protected m_pParent As IObject
        Protected m_pXmlElement As XmlElement
        Protected m_pAttributes As Hashtable
        Protected m_pBindingInfo As Engine.Binding.Info.IObject

#End Region

#Region "Constructor"

        Public Sub New()
            m_pAttributes = New Hashtable()
        End Sub

#End Region

#Region "IObject implementation"


        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            Dim oXML As Engine.API.XML
            oXML = New Engine.API.XML(XMLElement)
            oXML.SetAttribute(m_pAttributes, "binding_type_assembly_name", Nothing, "empty")
            oXML.SetAttribute(m_pAttributes, "binding_type_class_name", Nothing, "empty")
            oXML.SetAttribute(m_pAttributes, "identifier", Nothing, "empty")
            CreateBindingInfo(oXML.LoadReferenceTag("binding_info_node", False, False, True))
        End Sub


        Public Overridable Sub Destroy() Implements IObject.Destroy
            If Not m_pBindingInfo Is Nothing Then
                m_pBindingInfo.Destroy()
            End If

        End Sub


        Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then
                    Return m_pAttributes("identifier")
                ElseIf m_pAttributes.Contains("name") Then
                    Return m_pAttributes("name")
                Else
                    Return m_pXmlElement.Name
                End If
            End Get
        End Property


        Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                Try
                    ' A Hashtable returns Nothing for an absent key instead of throwing. So here
                    ' an absent key gives Nothing, and [default] is returned only when indexing
                    ' throws, for example for a Nothing name. Binder.Attribute checks Contains and
                    ' returns [default] for an absent key too.
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property


        Public Overridable ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Engine.Data.IDataObject.Workspace
            Get
                If m_pParent Is Nothing Then Return Nothing
                ' Gives Nothing when there is no parent or the parent is not an IDataObject.
                If Not (TypeOf m_pParent Is Engine.Data.IDataObject) Then Return Nothing
                Return CType(m_pParent, Engine.Data.IDataObject).Workspace
            End Get
        End Property

#End Region

#Region "IClass implementation"


        Public Overridable ReadOnly Property BindingInfo() As Engine.Binding.Info.IObject Implements IClass.BindingInfo
            Get
                Return m_pBindingInfo
            End Get
        End Property


        ''' <summary>
        ''' BindingValue, BindingNullValue and ItemValue all go through BindingInfo. BindingInfo is
        ''' Nothing when no binding_info_node was configured, so these members throw in that case.
        ''' </summary>
        Public Overridable Property BindingValue(ByVal pRow As Engine.Data.IRow, Optional ByVal autoUpdate As Boolean = True) As Object Implements IClass.BindingValue
            Get
                ' The getter always passes True; autoUpdate only affects the setter.
                Return Me.BindingInfo.BindingValue(pRow, True)
            End Get
            Set(ByVal Value As Object)
                Me.BindingInfo.BindingValue(pRow, autoUpdate) = Value
            End Set
        End Property


        Public Overridable ReadOnly Property BindingNullValue() As Object Implements IClass.BindingNullValue
            Get
                Return Me.BindingInfo.BindingNullValue
            End Get
        End Property

        Public Overridable Property ItemValue(ByVal bindingObject As Object) As Object Implements IClass.ItemValue
            Get
                Return Me.BindingInfo.ItemValue(bindingObject)
            End Get
            Set(ByVal Value As Object)
                Me.BindingInfo.ItemValue(bindingObject) = Value
            End Set
        End Property


        Public Overridable Function GetRow(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow Implements IClass.GetRow
            Return pRow
        End Function


        Public Overridable Function GetRows(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow() Implements IClass.GetRows
            ' Never returns Nothing: a Nothing row gives an empty array, so callers can loop over
            ' the result without a check.
            If pRow Is Nothing Then Return New Engine.Data.IRow() {}
            Return New Engine.Data.IRow() {pRow}
        End Function


        Public Overridable Function CreateBindingType(ByVal pObject As Object) As Engine.Binding.Type.IObject Implements IClass.CreateBindingType
            ' Returns Nothing for a Nothing object, or when no instance is created. Binder stores
            ' such Nothing entries in its type list as they are.
            If pObject Is Nothing Then Return Nothing

            Dim assemblyName As String = Me.Attribute("binding_type_assembly_name")
            Dim className As String = Me.Attribute("binding_type_class_name")

            Dim pClass As Engine.Binding.Type.IObject
            ' pObject is the only constructor argument. The new type is then created with this
            ' class as its parent and the same XML element this class was read from.
            pClass = CType(Engine.API.Assembly.CreateInstance(assemblyName, className, New Object() {pObject}), Engine.Binding.Type.IObject)
            If Not pClass Is Nothing Then
                pClass.Create(Me, m_pXmlElement)
            End If
            Return pClass
        End Function

        Private Sub CreateBindingInfo(ByVal pXMLElement As System.Xml.XmlElement)
            ' binding_info_node is optional; without it m_pBindingInfo stays Nothing.
            If pXMLElement Is Nothing Then Exit Sub

            Dim pXML As Engine.API.XML
            pXML = New Engine.API.XML(pXMLElement)

            m_pBindingInfo = pXML.CreateInstance("assembly_name", "class_name", Nothing)
            If Not m_pBindingInfo Is Nothing Then m_pBindingInfo.Create(Me, pXMLElement)
        End Sub

#End Region

    End Class
#End Region

#Region "Class RequestRow"
    ''' <exclude />
    ''' <summary>
    ''' <see cref="IRequestRow"/> implementation class
    ''' </summary>
    Public Class RequestRow
        Inherits [Class]
        Implements IRequestRow

#Region "Private members"

        Protected m_pRowRequest As Engine.Tool.IRowRequest

#End Region

#Region "Others Implementation"

#Region "IObject implementation"
        ''' <summary>
        ''' <see cref="IObject.Create"/>
        ''' </summary>
        ''' <remarks>
        ''' Read xml tag <see cref="CreateRequestRow" />
        ''' </remarks>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
            MyBase.Create(Parent, XMLElement)
            Dim pXmlElement As Engine.API.XML
            pXmlElement = New Engine.API.XML(XMLElement)
            CreateRequestRow(pXmlElement.LoadReferenceTag("request_row_node", True, False, True))
        End Sub

        ''' <summary>
        ''' <see cref="IObject.Destroy"/>
        ''' </summary>
        Public Overrides Sub Destroy()
            ' The row request is destroyed before the base destroys the binding info.
            If Not m_pRowRequest Is Nothing Then m_pRowRequest.Destroy()
            MyBase.Destroy()
        End Sub

#End Region

#End Region

#Region "IClass implementation"

        ''' <summary>
        ''' <see cref="IClass.BindingValue"/>
        ''' </summary>
        ''' <remarks>
        ''' First, require the row using <see cref="GetRow"/> then call MyBase.BindingValue
        ''' </remarks>
        Default Public Overrides Property BindingValue(ByVal pRow As Engine.Data.IRow, Optional ByVal autoUpdate As Boolean = True) As Object
            Get
                Dim pFilteredRow As Engine.Data.IRow
                pFilteredRow = Me.GetRow(pRow)
                ' The filtered row, which may be Nothing, is passed on to the base, and autoUpdate
                ' is always True for reads.
                Return MyBase.BindingValue(pFilteredRow, True)
            End Get
            Set(ByVal Value As Object)
                Dim pFilteredRow As Engine.Data.IRow
                pFilteredRow = Me.GetRow(pRow)
                ' A write is dropped when the row request resolves to no row.
                If Not pFilteredRow Is Nothing Then MyBase.BindingValue(pFilteredRow, autoUpdate) = Value
            End Set
        End Property

        ''' <summary>
        ''' <see cref="IClass.GetRow"/>
        ''' </summary>
        ''' <remarks>
        ''' If a <see cref="Engine.Tool.IRowRequest"/> object is present then call its <see cref="GetRow"/> and call MyBase.GetRow
        ''' </remarks>
        Public Overrides Function GetRow(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow
            Dim pIntermediateRow As Engine.Data.IRow
            pIntermediateRow = pRow

            If Not Me.m_pRowRequest Is Nothing Then
                ' The row request's result replaces the incoming row, and it may be Nothing even
                ' for a non-Nothing row.
                pIntermediateRow = Me.m_pRowRequest.GetRow(pRow)
            End If

            ' The base GetRow returns its argument unchanged, so the result is the row request's
            ' row, or pRow when there is no row request.
            Return MyBase.GetRow(pIntermediateRow)
        End Function


        Public Overrides Function GetRows(ByVal pRow As Engine.Data.IRow) As Engine.Data.IRow()
            Dim pIntermediateRows As Engine.Data.IRow()
            If pRow Is Nothing Then
                pIntermediateRows = New Engine.Data.IRow() {}
            Else
                pIntermediateRows = New Engine.Data.IRow() {pRow}
            End If

            If Not Me.m_pRowRequest Is Nothing Then
                ' When a row request exists, its result is returned as is, including for a Nothing
                ' row, and the default array built above is discarded. MyBase.GetRows is never
                ' called here.
                pIntermediateRows = Me.m_pRowRequest.GetRows(pRow)
            End If

            Return pIntermediateRows
        End Function

#End Region

#Region "IRequestRow implementation"

        ''' <summary>
        ''' <see cref="IRequestRow.RowRequest"/>
        ''' </summary>
        Public ReadOnly Property RowRequest() As Engine.Tool.IRowRequest Implements IRequestRow.RowRequest
            Get
                Return Me.m_pRowRequest
            End Get
        End Property


#End Region

#Region "Others Members"

        ''' <summary>
        ''' If the XML element is not nothing, read the xml request row reference and create it, then create (<see cref="IObject.Create"/>) it.
        ''' </summary>
        ''' <param name="pXMLElement">A <see cref="System.Xml.XmlElement"/></param>
        Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)
            ' request_row_node is optional. Without it m_pRowRequest stays Nothing, and GetRow and
            ' GetRows pass rows through unchanged.
            If pXMLElement Is Nothing Then Exit Sub

            Dim pXML As Engine.API.XML
            pXML = New Engine.API.XML(pXMLElement)

            Me.m_pRowRequest = pXML.CreateInstance("assembly_name", "class_name", Nothing)
            If Not m_pRowRequest Is Nothing Then m_pRowRequest.Create(Me, pXMLElement)

        End Sub

#End Region

    End Class
#End Region
End Namespace

Namespace Control
#Region "Class Binder"
    ''' <summary>
    ''' <see cref="IBinder"/> implementation class
    ''' </summary>
    ''' <remarks>
    ''' The binder is a bridge between the engine and the bound user interface components. The component are each assigned a binding type using the
    ''' binder classes attribute. This attribute is a
    ''' <see cref="Engine.Collection.ArrayList"/> of <see cref="Engine.Binding.Class.IClass"/>
    ''' </remarks>
    ''' <exclude/>
    Public Class Binder
        Implements IBinder

#Region "Private Members"

        ''' <summary>
        ''' The parent <see cref="IObject"/>
        ''' </summary>
        Protected m_pParent As IObject

        ''' <summary>
        ''' The XML Element node from which the object has been created <seealso cref="Create"/>
        ''' </summary>
        Protected m_pXmlElement As System.Xml.XmlElement

        ''' <summary>
        ''' A list of all attributes of the current object (see above) read in <see cref="Create"/>
        ''' </summary>
        Protected m_pAttributes As Hashtable


        Protected m_pBinderClasses As Engine.Collection.ArrayList

        ''' <summary>
        ''' One binding type per entry of m_pBinderClasses, built by CreateBindingType; entries may
        ''' be Nothing.
        ''' </summary>
        Protected m_pBinderTypes As ArrayList
        ''' <summary>
        ''' Caches the control found by GetBindingObject; it is set only on a successful match.
        ''' </summary>
        Protected m_pBindingObject As Object
#End Region

#Region "Constuctor"

        Public Sub New()
            m_pAttributes = New Hashtable()
        End Sub

#End Region


#Region "Others Implementation"

#Region "IObject implementation"
        ''' <summary>
        ''' <see cref="IObject.Create"/>
        ''' </summary>
        ''' <remarks>
        ''' Read xml tag <see cref="CreateBindingClasses" />
        ''' </remarks>

        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create
            Dim pXML As Engine.API.XML
            m_pParent = Parent
            m_pXmlElement = XMLElement
            pXML = New Engine.API.XML(XMLElement)

            pXML.SetAttribute(m_pAttributes, "name", Nothing, "empty")
            pXML.SetAttribute(m_pAttributes, "identifier", Nothing, "empty")
            ' Writes back the resolved identifier so that Attribute("identifier") and RowClassName
            ' return it. For example, if no identifier key was stored and name is "txtCity", the
            ' stored identifier becomes "txtCity". If neither key was stored, it becomes the XML
            ' element name.
            m_pAttributes("identifier") = Me.Identifier

            CreateBindingClasses(pXML.LoadReferenceTag("binding_classes_node", False, False, True))
        End Sub

        ''' <summary>
        ''' <see cref="IObject.Destroy"/>
        ''' </summary>
        Public Overridable Sub Destroy() Implements Engine.IObject.Destroy
            If Not Me.m_pBinderTypes Is Nothing Then
                Dim pType As Engine.Binding.Type.IObject
                For Each pType In Me.m_pBinderTypes
                    If Not pType Is Nothing Then pType.Destroy()
                Next
                ' The list is cleared but not set to Nothing, so a later CreateBindingType will
                ' not rebuild it.
                Me.m_pBinderTypes.Clear()
            End If

            If Not Me.m_pBinderClasses Is Nothing Then Me.m_pBinderClasses.Destroy()
        End Sub

        ''' <summary>
        '''<see cref="IObject.Identifier"/>
        ''' </summary>
        ''' <remarks>
        ''' The identifier is a unique identification string for the object. It can be used as a key for a Hashtable object. If the attribute identifier is absent then look for a name attribute.
        ''' If that attribute is not found use the node name.
        ''' </remarks>
        Public Overridable ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
            Get
                If Me.m_pAttributes.Contains("identifier") Then
                    Return Me.m_pAttributes("identifier")
                ElseIf Me.m_pAttributes.Contains("name") Then
                    Return Me.m_pAttributes("name")
                Else
                    Return Me.m_pXmlElement.Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' <see cref="IObject.Attribute"/>
        ''' </summary>
        ''' <remarks>
        ''' Simply read one of the attribute created with the xml element attributes. If no attribute is found return the default value.
        ''' </remarks>
        Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
            Get
                Try
                    If Me.m_pAttributes.Contains(Name) Then Return Me.m_pAttributes(Name)
                    Return [default]
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>
        ''' <see cref="IObject.Workspace"/>
        ''' </summary>
        ''' <remarks>
        ''' Return the <see cref="Engine.Data.IWorkspace"/> of the parent object.
        ''' </remarks>
        Public Overridable ReadOnly Property Workspace() As Engine.Data.IWorkspace Implements Engine.Data.IDataObject.Workspace
            Get
                If Me.m_pParent Is Nothing Then Return Nothing
                If Not TypeOf (Me.m_pParent) Is Engine.Data.IDataObject Then Return Nothing
                Return CType(Me.m_pParent, Engine.Data.IDataObject).Workspace
            End Get
        End Property

#End Region

#Region "IDataReceiver implementation"

        ''' <summary>
        ''' <see cref="IDataReceiver.BindData"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.BindData"/> for each one of them.
        ''' </remarks>
        Public Overridable Function BindData(ByVal pRows() As Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Engine.Binding.IDataReceiver.BindData
            If Me.m_pBinderClasses Is Nothing Then Return Nothing

            ' Every binding type is unbound first, with no rows and no transaction action, so the
            ' previous binding is released before the new rows are bound.
            Me.UnbindData(Nothing, transactionAction.None)

            Dim pBindingObject As Object
            Dim pBinderType As Engine.Binding.Type.IObject
            pBindingObject = GetBindingObject()
            ' This returns Nothing when no control with the configured name is found, but only
            ' after the unbinding above has already run.
            If pBindingObject Is Nothing Then Return Nothing

            If Me.m_pBinderTypes Is Nothing Then Me.CreateBindingType()

            ' The Behaviour argument is not passed on; each type always receives an empty string.
            For Each pBinderType In Me.m_pBinderTypes
                If Not pBinderType Is Nothing Then pBinderType.BindData(pRows, "")
            Next

            Return pBindingObject

        End Function

        ''' <summary>
        ''' <see cref="IDataReceiver.BindNewData"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.BindNewData"/> for each one of them.
        ''' </remarks>
        Public Overridable Function BindNewData(ByVal pRows() As Engine.Data.IRow) As Object Implements Engine.Binding.IDataReceiver.BindNewData
            ' Unlike BindData, this does not release existing bindings first.
            If Me.m_pBinderClasses Is Nothing Then Return Nothing

            Dim pBindingObject As Object
            Dim pBinderType As Engine.Binding.Type.IObject
            pBindingObject = GetBindingObject()
            If pBindingObject Is Nothing Then Return Nothing

            If Me.m_pBinderTypes Is Nothing Then Me.CreateBindingType()

            For Each pBinderType In Me.m_pBinderTypes
                If Not pBinderType Is Nothing Then pBinderType.BindNewData(pRows)
            Next

            Return pBindingObject
        End Function

        ''' <summary>
        ''' <see cref="IDataReceiver.UnbindData"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.UnbindData"/> for each one of them.
        ''' </remarks>
        Public Overridable Sub UnbindData(ByVal pRows() As Engine.Data.IRow, ByVal eTransaction As transactionAction) Implements Engine.Binding.IDataReceiver.UnbindData
            Dim pBinderType As Engine.Binding.Type.IObject

            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.UnbindData(pRows, eTransaction)
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.UpdateRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.UpdateRow"/> for each one of them.
        ''' </remarks>
        Public Sub UpdateRow(ByRef cancel As Boolean) Implements Engine.Binding.IDataReceiver.UpdateRow
            Dim pBinderType As Engine.Binding.Type.IObject

            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    ' cancel is checked before each type. Once any type sets it to True, the
                    ' remaining types are skipped and the caller sees True. If it is already True
                    ' on entry, no type is called.
                    If cancel Then Exit Sub
                    If Not pBinderType Is Nothing Then
                        pBinderType.UpdateRow(cancel)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.UndoRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.UndoRow"/> for each one of them.
        ''' </remarks>
        Public Sub UndoRow() Implements Engine.Binding.IDataReceiver.UndoRow
            Dim pBinderType As Engine.Binding.Type.IObject

            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.UndoRow()
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.AddRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.AddRow"/> for each one of them.
        ''' </remarks>
        Public Sub AddRow() Implements Engine.Binding.IDataReceiver.AddRow
            Dim pBinderType As Engine.Binding.Type.IObject

            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.AddRow()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.CopyRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.CopyRow"/> for each one of them.
        ''' </remarks>
        Public Sub CopyRow(ByVal pRowToCopy As Engine.Data.IRow) Implements Engine.Binding.IDataReceiver.CopyRow
            Dim pBinderType As Engine.Binding.Type.IObject

            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.CopyRow(pRowToCopy)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.DeleteRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.DeleteRow"/> for each one of them.
        ''' </remarks>
        Public Sub DeleteRow(ByRef cancel As Boolean) Implements Engine.Binding.IDataReceiver.DeleteRow
            Dim pBinderType As Engine.Binding.Type.IObject

            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    ' Same rule as UpdateRow: once a type sets cancel, the remaining types are
                    ' skipped.
                    If cancel Then Exit Sub
                    If Not pBinderType Is Nothing Then
                        pBinderType.DeleteRow(cancel)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.RefreshRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.RefreshRow"/> for each one of them.
        ''' </remarks>
        Public Sub RefreshRow() Implements Engine.Binding.IDataReceiver.RefreshRow
            Dim pBinderType As Engine.Binding.Type.IObject
            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.RefreshRow()
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' <see cref="IDataReceiver.GetInfoRow"/>
        ''' </summary>
        ''' <remarks>
        ''' Loop on all binding types and call <see cref="IDataReceiver.GetInfoRow"/> for each one of them as long as we must propagate.
        ''' Return the last value read.
        ''' </remarks>
        Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Engine.Binding.IDataReceiver.GetInfoRow
            Dim value As Object = Nothing
            Dim pBinderType As Engine.Binding.Type.IObject
            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    ' Each call overwrites value, so the result comes from the last type called. A
                    ' type clears propagate to stop the others. If propagate is False on entry,
                    ' Nothing is returned.
                    If Not propagate Then Exit For
                    If Not pBinderType Is Nothing Then
                        value = pBinderType.GetInfoRow(name, propagate, params)
                    End If
                Next
            End If
            Return value
        End Function

        ''' <summary>
        ''' <see cref="IBinder.IsClassName"/>
        ''' </summary>
        ''' <remarks>
        ''' Return always true.
        ''' </remarks>
        Public Overridable Function IsClassName(ByVal pRow As Engine.Data.IRow) As Boolean Implements IBinder.IsClassName
            Return True
        End Function

        ''' <summary>
        ''' <see cref="IBinder.RowClassName"/>
        ''' </summary>
        ''' <remarks>
        ''' Simply request for the identifier
        ''' </remarks>
        Public Overridable ReadOnly Property RowClassName() As String Implements IBinder.RowClassName
            Get
                ' Reads the identifier written back in Create, which already holds the fallback to
                ' name or element name when no identifier key was stored.
                Return Me.Attribute("identifier")
            End Get
        End Property

#End Region

#End Region

#Region "Members Implementation"

        ''' <summary>
        ''' Use <see cref="GetBindingObject"/>
        ''' </summary>
        Public ReadOnly Property BindingObject() As Object Implements IBinder.BindingObject
            Get
                Return Me.GetBindingObject()
            End Get
        End Property

        ''' <summary>
        ''' Simply return the Binding Classes collection
        ''' </summary>
        Public ReadOnly Property BindingClasses() As Object Implements IBinder.BindingClasses
            Get
                Return Me.m_pBinderClasses
            End Get
        End Property

        ''' <summary>
        ''' Loop on all binding types and call <see cref="Locate"/> for each one of them.
        ''' </summary>
        Public Sub Locate() Implements IBinder.Locate
            Dim pBinderType As Engine.Binding.Type.IObject
            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.Locate()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Loop on all binding types and call <see cref="AddToSelection"/> for each one of them.
        ''' </summary>
        Public Sub AddToSelection() Implements IBinder.AddToSelection
            Dim pBinderType As Engine.Binding.Type.IObject
            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.AddToSelection()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Loop on all binding types and call <see cref="SetRelated"/> for each one of them.
        ''' </summary>
        Public Sub SetRelated(ByVal relatedRow As Engine.Data.IRow) Implements IBinder.SetRelated
            Dim pBinderType As Engine.Binding.Type.IObject
            If Not Me.m_pBinderTypes Is Nothing Then
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        pBinderType.SetRelated(relatedRow)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Return the bound rows of the first binding type found.
        ''' </summary>
        Public Function GetBindedRows() As Engine.Data.IRow() Implements IBinder.GetBindedRows
            Dim pBinderType As Engine.Binding.Type.IObject
            If Not Me.m_pBinderTypes Is Nothing Then
                ' Only the first non-Nothing type is asked, even if it returns Nothing or an empty
                ' array; the other types are never consulted.
                For Each pBinderType In Me.m_pBinderTypes
                    If Not pBinderType Is Nothing Then
                        Return pBinderType.GetBindedRows
                    End If
                Next
            End If
            Return Nothing
        End Function

#End Region

#Region "Others Members"
        ''' <summary>
        ''' If the XML element is not nothing, read the xml binding classes reference and create it, then create (<see cref="Create"/>) it. Finally create the binding type
        ''' </summary>
        ''' <param name="pXMLElement">A <see cref="System.Xml.XmlElement"/></param>
        Protected Sub CreateBindingClasses(ByVal pXMLElement As System.Xml.XmlElement)
            If pXMLElement Is Nothing Then Exit Sub

            Dim pXML As Engine.API.XML
            pXML = New Engine.API.XML(pXMLElement)
            Me.m_pBinderClasses = pXML.CreateInstance("assembly_name", "class_name", Nothing)
            If Not Me.m_pBinderClasses Is Nothing Then
                ' The collection receives the binder's parent, not the binder itself. Binding
                ' types are built only when the collection was created.
                Me.m_pBinderClasses.Create(m_pParent, pXML.XMLElement)
                Me.CreateBindingType()
            End If
        End Sub

        ''' <summary>
        ''' Retreive the binding object and call CreateBindingType for each <see cref="Engine.Binding.Class.IClass"/> of the collection
        ''' </summary>
        Protected Overridable Sub CreateBindingType()
            Dim pObject As Object = GetBindingObject()

            ' When the control is not found, m_pBinderTypes stays Nothing until a later BindData or
            ' BindNewData finds the control and builds the binding types.
            If pObject Is Nothing Then
                ' The warning names the configured control so an unmatched name can be traced back
                ' to its XML element.
                App.Trace("Can not find binding object : " & Me.Attribute("name"), App.logSeverity.Warning, Nothing, m_pXmlElement)
                Exit Sub
            End If

            ' Binding types are built only once, and the list is never rebuilt afterwards. It
            ' holds one entry per binding class, in collection order. An entry is Nothing when
            ' that class creates no type, which is why every loop over the list checks for
            ' Nothing.
            If Me.m_pBinderTypes Is Nothing Then
                Me.m_pBinderTypes = New ArrayList()
                Dim pClass As Engine.Binding.Class.IClass
                For Each pClass In Me.m_pBinderClasses
                    Me.m_pBinderTypes.Add(pClass.CreateBindingType(pObject))
                Next

            End If
        End Sub

        ''' <summary>
        ''' Return the control using the name attribute.
        ''' </summary>
        Protected Overridable Function GetBindingObject() As Object
            ' The control is cached only once found. A miss is not cached, so every call repeats
            ' the search until the control exists. Only the parent itself and its direct children
            ' are searched, so a control nested inside a panel or group box of the parent is never
            ' found.
            If Not Me.m_pBindingObject Is Nothing Then Return Me.m_pBindingObject

            Dim sControlName As String
            sControlName = Me.m_pAttributes("name")

            ' In Visual Basic a Nothing string compares equal to String.Empty, so a missing name
            ' attribute also gives Nothing here.
            If Not (sControlName = String.Empty) Then
                If TypeOf (Me.m_pParent) Is System.Windows.Forms.Control Then
                    Dim pControl As System.Windows.Forms.Control
                    pControl = CType(Me.m_pParent, System.Windows.Forms.Control)

                    If pControl.Name = sControlName Then
                        Me.m_pBindingObject = pControl
                        Return Me.m_pBindingObject
                    End If

                    Dim pChildControl As System.Windows.Forms.Control
                    For Each pChildControl In pControl.Controls
                        If pChildControl.Name = sControlName Then
                            Me.m_pBindingObject = pChildControl
                            Return Me.m_pBindingObject
                        End If
                    Next
                    Return Nothing
                Else
                    Return Nothing
                End If
            End If
            Return Nothing
        End Function

#End Region

    End Class

#End Region

End Namespace
