' Gives an empty column an identifier built from a prefix and the current clock ticks. A shared
' counter makes the number strictly increase across all instances. Values already present are
' kept, so each row gets its identifier once.
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

Public Class UniqueIDByTicks : Implements IValueGenerator

    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As New Hashtable

#Region "IValueGenerator Members"

    ''' <summary>
    ''' Shared by every instance, so all generators in the process draw from one increasing
    ''' sequence.
    ''' </summary>
    Private Shared m_lastTicksGenerated As Long = 0

    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent : m_pxmlElement = XMLElement
        Dim xElement As New XML(XMLElement)
        ' class_unique_id becomes the text prefix of each generated value.
        xElement.SetAttribute(m_pAttributes, "class_unique_id", String.Empty, "empty")
        xElement.SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            Return If(m_pAttributes.Contains("identifier"), m_pAttributes("identifier"), If(m_pAttributes.Contains("name"), m_pAttributes("name"), m_pxmlElement.Name))
        End Get
    End Property
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property
    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            Return If(m_pParent Is Nothing OrElse TypeOf m_pParent Is IDataObject = False, Nothing, DirectCast(m_pParent, IDataObject).Workspace)
        End Get
    End Property
    Public Sub SetValue(ByVal column As IColumn, ByVal row As IRow) Implements IValueGenerator.SetValue
        If column Is Nothing OrElse row Is Nothing Then Exit Sub
        '
        ' Do not generate on update: For example: if category is changed, new ID should not be generated
        '
        If row(column.ColumnName) Is DBNull.Value OrElse row(column.ColumnName) = "0" OrElse String.Empty.Equals(Trim(row(column.ColumnName))) Then
            Dim ticks As Long = Convert.ToString(DateTime.Now.Ticks)
            ' When the clock has not moved past the last value, the counter steps by one instead:
            ' last 1000 and now 1000 give 1001, while now 1500 gives 1500.
            If ticks <= m_lastTicksGenerated Then
                m_lastTicksGenerated += 1
                ticks = m_lastTicksGenerated
            End If
            m_lastTicksGenerated = ticks
            ' With prefix "AB" and ticks 1001, the column receives "AB1001".
            row(column.ColumnName) = Me.Attribute("class_unique_id") & ticks
        End If
    End Sub

#End Region

End Class
