Imports System.Data.SqlClient
Imports Welvoto.Topoforms.Engine

#Region "IColumn"

'---------------------------------------------------------------------------------------
' Interface: Column
' Decription: Data.Table column.
'---------------------------------------------------------------------------------------
Public Interface IColumn : Inherits IDataObject
    Property IsChanging() As Boolean
    Property OnChangeDefaultValue() As Object
    Property SourceColumnName() As String
    ReadOnly Property IsMandatory() As Boolean
    ReadOnly Property IsUnique() As Boolean
    ReadOnly Property IsUniqueInRelation() As String
    ReadOnly Property ParentMustExist() As Boolean
    ReadOnly Property SetParentDirty() As Boolean
    Property ExpressionColumn() As String
    ReadOnly Property IsPartOfKey() As Boolean
    ReadOnly Property IgnoreWhenCopy() As Boolean
    ReadOnly Property IsEditable() As Boolean
    Property IsAggregate() As Boolean
    ReadOnly Property Description() As String
    Property SaveExcel() As Boolean
    Property LastNumberGenerated() As Object
    '
    'Table:
    'Returns the associated Table to which this Column belongs. (Read only)
    ReadOnly Property Table() As ITable
    '
    'ColumnName:
    'Gets or sets the name of the column.
    Property ColumnName() As String
    '
    'DataType:
    'Gets or sets the type of data stored in this column.
    Property DataType() As Type
    '
    'AutoIncrement:
    'Gets or sets whether the column automatically increments the value of the column for new rows added to the table.
    Property AutoIncrement() As Boolean
    '
    'AutoIncrementStep:
    'Gets or sets the increment used by a column with its AutoIncrement property set to true.
    Property AutoIncrementStep() As Long
    '
    'AutoIncrementSeed:
    'Gets or sets the starting value for a column that has its AutoIncrement property set to true.
    Property AutoIncrementSeed() As Long
    '
    'AllowDBNull:
    'Gets or sets a value that indicates whether null values are allowed in this column for 
    'rows belonging to the table.
    Property AllowDBNull() As Boolean
    '
    'DefaultValue:
    'Gets or sets the value that is assigned to this column when you create new rows.
    Property DefaultValue() As Object
    '
    'Expression:
    'Gets or sets the expression used to filter rows, calculate the values in a column, or create aggregate columns.
    Property Expression() As String
    '
    'GenerateValue:
    'Generate the column's value as a function of value generation parameters within this object. 
    'The m_pXmlElement contains a reference to the value generation parameters on the form
    '	definition of given column.
    'To obtain the values generate by this column's GenereteValue method all we have to do is to call the 
    '	column's "GenerateValue" method and we check the appropriate value within the row given as an argument.
    'This procedure is typicaly called from the CreateNewRow method and it is related to columns, whose 
    '	values we want to "AutoGenerate" in such instance.
    Sub GenerateValue(ByVal row As IRow)
    '
    'GenerateValueOnUpdate:
    'Generate the column's value as a function of value generation parameters within this object. 
    'The m_pXmlElement contains a reference to the value generation parameters on the form
    '	definition of given column.
    'To obtain the values generate by this column's GenereteValue method all we have to do is to call the 
    '	column's "GenerateUpdateValue" method and we check the appropriate value within the row given as an argument.
    'This procedure is typicaly called from the row's StoreData method when we store the data which is a new one
    '	and related to a column, whose values we want to "AutoGenerate" in this instance. If this value has already 
    '	been generated for this row we are not going to regenerate it, we use it directly instead.
    Sub GenerateValueOnUpdate(ByVal row As IRow)
    '
    'GenerateValueOnCreate:
    'Generate the column's value as a function of value generation parameters within this object. 
    'The m_pXmlElement contains a reference to the value generation parameters on the form
    '	definition of given column.
    'To obtain the values generate by this column's GenereteValue method all we have to do is to call the 
    '	column's "GenerateValueOnCreate" method and we check the appropriate value within the row given as an argument.
    'This procedure is typicaly called from the CreateNewRow method and it is related to columns, whose 
    '	values we want to "AutoGenerate" in such instance.
    Sub GenerateValueOnCreate(ByVal row As IRow)

End Interface

#End Region
