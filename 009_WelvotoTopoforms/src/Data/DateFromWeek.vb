' Fills a date column from three other columns of the same row holding a year, a week number and a
' day number within that week. Create reads the three column names into the attribute hashtable.
' SetValue reads the row's values and skips rows with null or out-of-range values. It then writes
' the Monday of that week, as found by GetFirstDateOfWeek, moved forward by the day number.
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.IO
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices

Namespace Data
Public Class DateFromWeek
    Implements Welvoto.Topoforms.Engine.Data.IValueGenerator

#Region "Private Variables"
    Protected m_pParent As Welvoto.Topoforms.Engine.IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As New System.Collections.Hashtable()

#End Region

#Region "Implementation of IValueGenerator"

    Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IValueGenerator.Create
        Me.m_pParent = Parent
        Me.m_pxmlElement = XMLElement

        Dim xmlProps As XML = New XML(XMLElement)

        xmlProps.SetAttribute(Me.m_pAttributes, "on_update_only", False, "boolean")
        ' Names of the year, week and day columns in the edited row; SetValue reads all three on
        ' every call.
        xmlProps.SetAttribute(Me.m_pAttributes, "field_name_year", String.Empty, "empty")
        xmlProps.SetAttribute(Me.m_pAttributes, "field_name_week", String.Empty, "empty")
        xmlProps.SetAttribute(Me.m_pAttributes, "field_name_day", String.Empty, "empty")
    End Sub

    Public Sub Destroy() Implements IValueGenerator.Destroy

    End Sub

    Public ReadOnly Property Identifier() As String Implements IValueGenerator.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return CStr(m_pAttributes("identifier"))
            End If
            If m_pAttributes.Contains("name") Then
                Return CStr(m_pAttributes("name"))
            End If
            Return m_pxmlElement.Name
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IValueGenerator.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                End If
                Return m_pAttributes(Name)
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements IValueGenerator.Workspace
        Get
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then
                Return Nothing
            End If
            Return CType(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
        End Get
    End Property
#End Region

#Region "Implementation of IParentValueGenerator"
    Public Sub SetValue(ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements IValueGenerator.SetValue
        If Not column Is Nothing Then
            If row Is Nothing Then
                Exit Sub
            End If
            ' If any of the three values is null, the target column is left untouched; Or
            ' evaluates all three lookups.
            If TypeOf row.Item(CStr(m_pAttributes("field_name_year"))) Is System.DBNull Or _
                TypeOf row.Item(CStr(m_pAttributes("field_name_week"))) Is System.DBNull Or _
                    TypeOf row.Item(CStr(m_pAttributes("field_name_day"))) Is System.DBNull Then
                Exit Sub
            End If
            Dim lYear As Long = CLng(row.Item(CStr(m_pAttributes("field_name_year"))))
            ' Years before 2000 are ignored and the column keeps its value.
            If lYear < 2000 Then
                Exit Sub
            End If
            ' dans ArcGIS la semaine commence a 1
            Dim lWeekNumber As Long = CLng(row.Item(CStr(m_pAttributes("field_name_week"))))
            If lWeekNumber < 1 Or lWeekNumber > 53 Then
                Exit Sub
            End If
            ' The day number is not range-checked: 1 gives the Monday, 3 the Wednesday, 0 the
            ' Sunday before and 8 the next Monday.
            Dim lDayCount As Long = CLng(row.Item(CStr(m_pAttributes("field_name_day"))))
            Dim dt As DateTime = GetFirstDateOfWeek(lYear, lWeekNumber)
            ' following flag is set to true before every modification to db. that occur through a computation and not by the user himself.
            modGlobalJALTERIA.UpdateDate = True
            row.Item(column.ColumnName) = dt.AddDays(lDayCount - 1L)
            ' following flag is reset to false once the computed value is written.
            modGlobalJALTERIA.UpdateDate = False
            row.Dirty = True
        End If
    End Sub

    'Calcule le premier jeudi de l'annee, qui definit la premiere semaine, puis ajoute le nombre de semaines.
    Private Function GetFirstDateOfWeek(ByVal lYear As Long, ByVal lWeekNumber As Long) As DateTime
        Dim dtOrigin As New DateTime(CInt(lYear), 1, 1)
        ' DayOfWeek counts Sunday as 0, so the offset runs from -2 to 4 and always lands on a
        ' Thursday; a Saturday 1 January gives -2, the Thursday two days earlier in the previous
        ' year.
        Dim nIndDayOfWeek As Integer = CInt(4 - dtOrigin.DayOfWeek)
        Dim dtFirstThursday As DateTime = dtOrigin.AddDays(nIndDayOfWeek)
        Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' The week of that Thursday follows the current culture's week rule and first weekday, so
        ' the result can differ between cultures.
        Dim FirstWeek As Integer = ci.Calendar.GetWeekOfYear(dtFirstThursday, ci.DateTimeFormat.CalendarWeekRule, ci.DateTimeFormat.FirstDayOfWeek)
        ' A Thursday in week 1 already lies in the first week, so one week less is added; a
        ' Thursday in the previous year gets that year's last week number and the full count is
        ' added. Example: if 1 January is a Saturday, the Thursday two days earlier plus 7 days
        ' minus 3 gives the Monday two days after 1 January for week 1.
        If FirstWeek <= 1 Then
            lWeekNumber -= 1L
        End If
        ' Taking three days off a Thursday gives the Monday of the same week, so every result is a
        ' Monday.
        Return dtFirstThursday.AddDays(lWeekNumber * 7L).AddDays(-3)
    End Function

#End Region

End Class
End Namespace
