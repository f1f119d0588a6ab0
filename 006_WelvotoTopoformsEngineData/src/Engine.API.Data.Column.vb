''' <summary>
''' Defines a DataColumn whose settings come from an XML element: Create reads the name, type,
''' defaults, auto-increment values, key, unique and mandatory flags, parent rules, expressions and
''' an optional value generator. IColumn members that exist on DataColumn shadow it and forward to
''' the base, so the table and callers of the interface see the same values. The other flags are
''' stored in fields and are only read back. Extra named settings sit in a hashtable that Attribute
''' reads and Create fills. The three GenerateValue methods pass a row to the generator built from
''' value_generator_node, and choose by its on_update_only setting whether it runs.
''' </summary>
Public Class Column
    Inherits DataColumn
    Implements IColumn

#Region "Attributes"

    ''' <summary>
    ''' Set by Create; Workspace is found through this parent only when it implements IDataObject.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pXMLElement As System.Xml.XmlElement
    ''' <summary>
    ''' Named settings read by Attribute; Create adds description and ignore_when_copy.
    ''' </summary>
    Protected m_pAttributes As Hashtable

    ''' <summary>
    ''' Loaded from onchange_default_value; DBNull when the element has no such tag.
    ''' </summary>
    Private m_OnChangeDefaultValue As Object
    Private m_bIsPartOfKey As Boolean
    Private m_sUniqueConstraintName As String
    Private m_bMandatory As Boolean
    Private m_bUnique As Boolean
    Private m_sUniqueInRelation As String
    Private m_bIsAggregate As Boolean = False
    ''' <summary>
    ''' Guard that ColumnExpression.SetValue sets while it writes into the row, so a nested call for
    ''' this column returns at once.
    ''' </summary>
    Private m_bIsChanging As Boolean
    Private m_sSourceColumnName As String
    Private m_bParentMustExist As Boolean
    Private m_bParentMustCreate As Boolean

    ''' <summary>
    ''' Built by CreateValueGenerator; when it is Nothing, all three GenerateValue methods do
    ''' nothing. Copy shares the same instance between columns.
    ''' </summary>
    Protected m_valueGenerator As IValueGenerator
    Protected m_ExpressionColumn As String

    Protected m_pLastNumberGenerated As Object
    Protected m_bSetParentDirty As Boolean = False
    Protected m_bResetDefaultValue As Boolean

    Protected m_bResetTONullOnCreate As Boolean

    Protected m_bSaveExcel As Boolean = False
#End Region


#Region "Methods"

    Public Sub New()
        m_pAttributes = New Hashtable
    End Sub

    ''' <summary>
    ''' Sets the source column name to the column name, which is the same fallback Create uses.
    ''' </summary>
    Public Sub New(ByVal sColumnName As String, ByVal pDataType As Type, ByVal expr As String)
        Me.New()
        ColumnName = sColumnName
        DataType = pDataType
        Expression = expr
        SourceColumnName = sColumnName
        m_pAttributes = New Hashtable
    End Sub

    Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create

        ' A missing element leaves the column unconfigured and without a parent, so Workspace
        ' returns Nothing.
        If XMLElement Is Nothing Then Exit Sub

        m_pParent = Parent
        m_pXMLElement = XMLElement

        Dim xml As New Engine.API.XML(m_pXMLElement)

        ' A name attribute wins; otherwise the tag name becomes the column name, e.g. an element
        ' named price gives column "price".
        If XMLElement.HasAttribute("name") Then
            ColumnName = CType(xml.LoadTag("name", "string", True, False, True, Nothing), String)
        Else
            ColumnName = XMLElement.Name
        End If

        ' Falls back to the ColumnName resolved just above, so this must come after the name is
        ' set.
        SourceColumnName = CType(xml.LoadTag("source_column_name", "string", False, False, True, ColumnName), String)

        ' The fallback description is the column name in single quotes, e.g. 'price'.
        xml.SetAttribute(m_pAttributes, "description", "'" & ColumnName & "'", "empty")
        xml.SetAttribute(m_pAttributes, "ignore_when_copy", False, "boolean")

        ' The type name must be one Type.GetType can resolve, such as System.String. DataType is
        ' set before DefaultValue so that the default converts to this type.
        DataType = System.Type.GetType(CType(xml.LoadTag("type", "string", True, False, True, Nothing), String))
        ' When the default does not convert, the DefaultValue setter swallows the error and the
        ' column keeps its previous default.
        DefaultValue = xml.LoadTag("default_value", "empty", False, False, True, DBNull.Value)
        OnChangeDefaultValue = xml.LoadTag("onchange_default_value", "empty", False, False, True, DBNull.Value)
        ResetDefaultValue = CType(xml.LoadTag("reset_default_value", "boolean", False, False, True, True), Boolean)
        ResetTONullOnCreate = CType(xml.LoadTag("reset_to_null", "boolean", False, False, True, False), Boolean)
        AutoIncrement = CType(xml.LoadTag("auto_increment", "boolean", False, False, True, False), Boolean)
        ' The seed and step fall back to -1 when the element has no value for them.
        AutoIncrementSeed = CType(xml.LoadTag("auto_increment_seed", "long", False, False, True, -1), Long)
        AutoIncrementStep = CType(xml.LoadTag("auto_increment_step", "long", False, False, True, -1), Long)

        m_bIsPartOfKey = CType(xml.LoadTag("key", "boolean", False, False, True, False), Boolean)
        m_sUniqueConstraintName = CType(xml.LoadTag("unique_constraint_name", "string", False, False, True, ""), String)
        m_bMandatory = CType(xml.LoadTag("mandatory", "boolean", False, False, True, False), Boolean)
        m_bUnique = CType(xml.LoadTag("unique", "boolean", False, False, True, False), Boolean)
        m_sUniqueInRelation = CType(xml.LoadTag("unique_in_relation", "string", False, False, True, ""), String)

        m_bParentMustExist = CType(xml.LoadTag("parent_must_exist", "boolean", False, False, True, False), Boolean)
        m_bParentMustCreate = CType(xml.LoadTag("parent_must_create", "boolean", False, False, True, False), Boolean)
        m_bSetParentDirty = CType(xml.LoadTag("set_parent_dirty", "boolean", False, False, True, False), Boolean)

        ' An empty expression leaves the column as a plain stored column.
        Expression = CType(xml.LoadTag("expression", "string", False, False, True, String.Empty), String)
        ExpressionColumn = CType(xml.LoadTag("expression_column", "string", False, False, True, String.Empty), String)

        ' The generator is created with this column as its parent, after all the column settings
        ' above are loaded.
        CreateValueGenerator(CType(xml.LoadReferenceTag("value_generator_node", False, False, True), System.Xml.XmlElement))

        SaveExcel = CType(xml.LoadTag("save_excel", "boolean", False, False, True, False), Boolean)

    End Sub

    Overridable Sub Destroy() Implements IObject.Destroy
        Me.Dispose()
    End Sub

#End Region

#Region "IColumn Members"

    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If Not TypeOf m_pParent Is IDataObject Then Return Nothing
            Return CType(m_pParent, IDataObject).Workspace
        End Get
    End Property

    ''' <summary>
    ''' Each shadowed property forwards to DataColumn, so code holding a DataColumn reference and
    ''' code holding an IColumn reference see the same value.
    ''' </summary>
    Public Shadows Property AllowDBNull() As Boolean Implements IColumn.AllowDBNull
        Get
            Return MyBase.AllowDBNull
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AllowDBNull = Value
        End Set
    End Property

    Public Shadows Property AutoIncrement() As Boolean Implements IColumn.AutoIncrement
        Get
            Return MyBase.AutoIncrement
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoIncrement = Value
        End Set
    End Property

    Public Shadows Property AutoIncrementSeed() As Long Implements IColumn.AutoIncrementSeed
        Get
            Return MyBase.AutoIncrementSeed
        End Get
        Set(ByVal Value As Long)
            MyBase.AutoIncrementSeed = Value
        End Set
    End Property

    Public Shadows Property AutoIncrementStep() As Long Implements IColumn.AutoIncrementStep
        Get
            Return MyBase.AutoIncrementStep
        End Get
        Set(ByVal Value As Long)
            MyBase.AutoIncrementStep = Value
        End Set
    End Property

    Public Shadows Property ColumnName() As String Implements IColumn.ColumnName
        Get
            Return MyBase.ColumnName
        End Get
        Set(ByVal Value As String)
            MyBase.ColumnName = Value
        End Set
    End Property

    Public ReadOnly Property Description() As String Implements IColumn.Description
        Get
            Return CType(Attribute("description", Nothing), String)
        End Get
    End Property

    Public Shadows Property DataType() As System.Type Implements IColumn.DataType
        Get
            Return MyBase.DataType
        End Get
        Set(ByVal Value As System.Type)
            MyBase.DataType = Value
        End Set
    End Property

    ''' <summary>
    ''' Conversion errors are discarded, e.g. "abc" on an Int32 column keeps the old default.
    ''' </summary>
    Public Shadows Property DefaultValue() As Object Implements IColumn.DefaultValue
        Get
            Return MyBase.DefaultValue
        End Get
        Set(ByVal Value As Object)
            Try
                MyBase.DefaultValue = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property OnChangeDefaultValue() As Object Implements IColumn.OnChangeDefaultValue
        Get
            Return m_OnChangeDefaultValue
        End Get
        Set(ByVal Value As Object)
            Try
                m_OnChangeDefaultValue = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property ResetDefaultValue() As Boolean
        Get
            Return m_bResetDefaultValue
        End Get
        Set(ByVal Value As Boolean)
            m_bResetDefaultValue = Value
        End Set
    End Property

    Public Property ResetTONullOnCreate() As Boolean
        Get
            Return m_bResetTONullOnCreate
        End Get
        Set(ByVal Value As Boolean)
            m_bResetTONullOnCreate = Value
        End Set
    End Property

    Public Property ExpressionColumn() As String Implements IColumn.ExpressionColumn
        Get
            Return m_ExpressionColumn
        End Get
        Set(ByVal Value As String)
            m_ExpressionColumn = Value
        End Set
    End Property

    Public Shadows Property Expression() As String Implements IColumn.Expression
        Get
            Return MyBase.Expression
        End Get
        Set(ByVal Value As String)
            MyBase.Expression = Value
        End Set
    End Property

    Public Property IsChanging() As Boolean Implements IColumn.IsChanging
        Get
            Return m_bIsChanging
        End Get
        Set(ByVal Value As Boolean)
            m_bIsChanging = Value
        End Set
    End Property

    Public ReadOnly Property IsMandatory() As Boolean Implements IColumn.IsMandatory
        Get
            Return m_bMandatory
        End Get
    End Property

    Public ReadOnly Property IsPartOfKey() As Boolean Implements IColumn.IsPartOfKey
        Get
            Return m_bIsPartOfKey
        End Get
    End Property
    Public ReadOnly Property IsUnique() As Boolean Implements IColumn.IsUnique
        Get
            Return m_bUnique
        End Get
    End Property

    ''' <summary>
    ''' Returns a string, not a flag; it is empty when unique_in_relation is not configured.
    ''' </summary>
    Public ReadOnly Property IsUniqueInRelation() As String Implements IColumn.IsUniqueInRelation
        Get
            Return m_sUniqueInRelation
        End Get
    End Property

    Public ReadOnly Property IgnoreWhenCopy() As Boolean Implements IColumn.IgnoreWhenCopy
        Get
            IgnoreWhenCopy = CType(Attribute("ignore_when_copy", False), Boolean)
            Exit Property
        End Get
    End Property

    Public ReadOnly Property IsEditable() As Boolean Implements IColumn.IsEditable
        Get
            Return True
        End Get
    End Property

    Public Property IsAggregate() As Boolean Implements IColumn.IsAggregate
        Get
            Return m_bIsAggregate
        End Get
        Set(ByVal value As Boolean)
            m_bIsAggregate = value
        End Set
    End Property

    Public Property SourceColumnName() As String Implements IColumn.SourceColumnName
        Get
            Return m_sSourceColumnName
        End Get
        Set(ByVal value As String)
            m_sSourceColumnName = value
        End Set
    End Property

    ''' <summary>
    ''' The owning table must implement ITable or the cast throws; a column not yet added to a table
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property Table() As ITable Implements IColumn.Table
        Get
            Return CType(MyBase.Table, ITable)
        End Get
    End Property

    Public ReadOnly Property UniqueConstraintName() As String
        Get
            Return m_sUniqueConstraintName
        End Get
    End Property

    Public ReadOnly Property ParentMustExist() As Boolean Implements IColumn.ParentMustExist
        Get
            Return m_bParentMustExist
        End Get
    End Property

    Public ReadOnly Property SetParentDirty() As Boolean Implements IColumn.SetParentDirty
        Get
            Return m_bSetParentDirty
        End Get
    End Property

    Public ReadOnly Property ParentMustCreate() As Boolean
        Get
            Return m_bParentMustCreate
        End Get
    End Property

    ''' <summary>
    ''' A missing key returns the default. A lookup that throws also returns the default: for
    ''' example, a Nothing name makes Contains throw, and that is caught here.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes.Item(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    Public Property LastNumberGenerated() As Object Implements IColumn.LastNumberGenerated
        Get
            Return m_pLastNumberGenerated
        End Get
        Set(ByVal Value As Object)
            m_pLastNumberGenerated = Value
        End Set
    End Property

    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            Return CType(Attribute("identifier", Nothing), String)
        End Get
    End Property

    ''' <summary>
    ''' An absent on_update_only comes back as Nothing, which compares equal to False, so such a
    ''' generator runs here and not in GenerateValueOnUpdate.
    ''' </summary>
    Public Sub GenerateValue(ByVal row As IRow) Implements IColumn.GenerateValue
        If m_valueGenerator Is Nothing Then Exit Sub
        If m_valueGenerator.Attribute("on_update_only", Nothing) = False Then
            m_valueGenerator.SetValue(Me, row)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of GenerateValue: only generators marked on_update_only run here.
    ''' </summary>
    Public Sub GenerateValueOnUpdate(ByVal row As IRow) Implements IColumn.GenerateValueOnUpdate
        If m_valueGenerator Is Nothing Then Exit Sub
        If m_valueGenerator.Attribute("on_update_only", Nothing) = True Then
            m_valueGenerator.SetValue(Me, row)
        End If
    End Sub

    ''' <summary>
    ''' Runs the generator whatever its on_update_only setting is.
    ''' </summary>
    Public Sub GenerateValueOnCreate(ByVal row As IRow) Implements IColumn.GenerateValueOnCreate
        If m_valueGenerator Is Nothing Then Exit Sub
        m_valueGenerator.SetValue(Me, row)
    End Sub

    Public Property SaveExcel() As Boolean Implements IColumn.SaveExcel
        Get
            Return m_bSaveExcel
        End Get
        Set(ByVal Value As Boolean)
            m_bSaveExcel = Value
        End Set
    End Property

#End Region

#Region "Copy object"
    ''' <summary>
    ''' Copies only the key flag, the unique constraint name and the generator reference. The
    ''' generator is shared, so its state (such as a ColumnExpression's cached linked column) is
    ''' shared as well.
    ''' </summary>
    Public Overridable Sub Copy(ByVal columnToCopy As Column)
        m_bIsPartOfKey = columnToCopy.m_bIsPartOfKey
        m_sUniqueConstraintName = columnToCopy.m_sUniqueConstraintName
        m_valueGenerator = columnToCopy.m_valueGenerator
    End Sub


#End Region

#Region "Private functions"

    Protected Sub CreateValueGenerator(ByVal xmlElement As System.Xml.XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Dim pXML As New Engine.API.XML(xmlElement)
        ' The class comes from the node's assembly_name and class_name. If no instance is
        ' produced, the column simply has no generator.
        m_valueGenerator = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IValueGenerator)
        If m_valueGenerator IsNot Nothing Then m_valueGenerator.Create(Me, xmlElement)
    End Sub

#End Region
End Class
