' Applies a property value written as text to any object through its type descriptor, with special
' handling for images from a resource file, combo box item lists, list view items and fonts.
Imports Welvoto.Topoforms.Engine.Mask
Imports System
Imports System.Xml
Imports System.Collections
Imports System.Reflection
Imports System.ComponentModel
Imports System.Resources
Imports Microsoft.VisualBasic
Imports System.Windows.Forms


Namespace Global.Welvoto.Topoforms.Engine.API
Public Class Control

#Region " Methods "

    'Set property of an object
    Sub SetPropertyValue(ByVal pObject As Object, ByVal sProperty As String, ByVal sValue As String, ByVal pResourceFile As ResXResourceReader, ByVal pXmlProperty As XmlElement)
        Try
            'Find property
            Dim collProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(pObject)
            ' The lookup ignores case, and an unknown property is skipped silently instead of
            ' raising an error.
            Dim p As PropertyDescriptor = collProperties.Find(sProperty, True)
            If p Is Nothing Then Exit Sub

            Select Case p.PropertyType.FullName
                Case "System.Drawing.Bitmap", "System.Drawing.Image", "System.Drawing.Icon"
                    'Get an image
                    If pResourceFile IsNot Nothing Then
                        ' Resource entries are scanned from the start, and the first whose key
                        ' equals the text is assigned. No match, or no resource file, leaves the
                        ' property unchanged.
                        Dim resources As IDictionaryEnumerator = pResourceFile.GetEnumerator
                        resources.Reset()
                        While resources.MoveNext
                            If resources.Key = sValue Then
                                Dim pButtonImage As Object = resources.Value
                                p.SetValue(pObject, pButtonImage)
                                Exit While
                            End If
                        End While
                    End If
                Case "System.Windows.Forms.ComboBox+ObjectCollection"
                    ' The comma-separated text is appended to the existing items; for example,
                    ' A,B,C adds three entries.
                    Dim sStringList() As String = sValue.Split(New Char() {","})
                    CType(pObject, ComboBox).Items.AddRange(CType(sStringList, Object()))
                Case "System.Windows.Forms.ListView+ListViewItemCollection"
                    Exit Sub
                Case "System.Object"
                    ' Object-typed properties receive the raw string.
                    Dim pValue As Object = sValue
                    p.SetValue(pObject, pValue)
                Case "System.Drawing.Font"
                    Dim pValue As Font = CType(TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(sValue), Font)

                    ' A DateTimePicker also gets the font for its drop-down calendar, through a
                    ' CalendarFont property found by its exact name.
                    If TypeOf pObject Is DateTimePicker Then
                        Dim pCalendarFont As PropertyDescriptor = collProperties.Find("CalendarFont", False)
                        If pCalendarFont IsNot Nothing Then
                            pCalendarFont.SetValue(pObject, pValue)
                        End If
                        Dim pDateTimePicker As DateTimePicker = CType(pObject, DateTimePicker)
                        pDateTimePicker.Font = pValue
                    Else
                        p.SetValue(pObject, pValue)
                    End If
                Case Else
                    ' Other types go through their TypeConverter with the invariant culture, so a
                    ' Point written as 10, 20 parses the same on any machine locale.
                    Dim pValue As Object = TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(sValue)
                    p.SetValue(pObject, pValue)
            End Select
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            ' Failures are wrapped with the value, the property name and the XML element that
            ' supplied them.
            Throw New AppException(ex, "Impossible de mettre à jour la valeur " & sValue & " pour la propriété " & sProperty & ".", pXmlProperty)
        End Try
    End Sub

#End Region

End Class
End Namespace
