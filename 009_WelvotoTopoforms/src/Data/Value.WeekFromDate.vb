Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.Data

Namespace Data
    ''' <summary>
    ''' Fonction permettant de calculer le numéro de la semaine par rapport à une Date 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class WeekFromDate
        Implements IValueGenerator
        ' Ex: <Value type="WeekFromDate" on_update_only="false" field_name_year="a35_annee" field_name_week="a39_semaine" field_name_day="a39_jour_semaine" field_name_date="a39_date_sai"/>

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
                ' Unlike the registry generator, this one defaults on_update_only to False.
                .SetAttribute(m_pAttributes, "on_update_only", False, "boolean")
                .SetAttribute(m_pAttributes, "field_name_year", String.Empty, "empty")
                .SetAttribute(m_pAttributes, "field_name_week", String.Empty, "empty")
                .SetAttribute(m_pAttributes, "field_name_day", String.Empty, "empty")
                .SetAttribute(m_pAttributes, "field_name_date", String.Empty, "empty")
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
        ''' Derives weekday, year and week from the date field and writes them to the three
        ''' configured fields. Field names come from the XML; none has a usable default.
        ''' </summary>
        Public Sub SetValue( _
            ByVal column As Welvoto.Topoforms.Engine.Data.IColumn, _
            ByVal row As Welvoto.Topoforms.Engine.Data.IRow) Implements Welvoto.Topoforms.Engine.Data.IValueGenerator.SetValue
            If column Is Nothing Then Exit Sub
            If row Is Nothing Then Exit Sub

            If UpdateDate Then Exit Sub

            '-- On trappe les erreurs possibles
            'Dans le cas où le champ a_39_Date_sai est un DBNULL
            If TypeOf row.Item(CType(m_pAttributes("field_name_date"), String)) Is DBNull Then
                Exit Sub
            End If

            '-- Numéro de jour dans la semaine, dimanche ayant le numéro 7 et lundi ayant le numéro 1
            Dim pDate As Date
            ' Only DBNull is screened above. A value that cannot convert to Date raises an
            ' exception here, and no field is written.
            pDate = CType(row.Item(CType(m_pAttributes("field_name_date"), String)), Date)
            ' DayOfWeek numbers Sunday 0 to Saturday 6, so only Sunday needs remapping; Monday to
            ' Saturday already match 1 to 6.
            If Int(pDate.DayOfWeek) = 0 Then
                row.Item(CType(m_pAttributes("field_name_day"), String)) = 7
            Else
                ' Str puts a leading space before positive numbers, which Trim removes, so a
                ' Wednesday is written as "3". Sunday, above, is written as the number 7.
                row.Item(CType(m_pAttributes("field_name_day"), String)) = Trim(Str(Int(pDate.DayOfWeek)))
            End If

            '-- Année et numéro de semaine
            Dim culture As System.Globalization.CultureInfo
            ' Both helpers receive the running user's current culture, so anything they take from
            ' it follows the machine's regional settings, not the data.
            culture = System.Globalization.CultureInfo.CurrentCulture
            row.Item(CType(m_pAttributes("field_name_year"), String)) = GetYearNumber(pDate, culture) 'a_35_annee
            row.Item(CType(m_pAttributes("field_name_week"), String)) = GetWeekNumber(pDate, culture) 'a_39_semaine

            ' Dirty marks the row as changed so the derived fields are written back.
            row.Dirty = True
        End Sub

    End Class


End Namespace
