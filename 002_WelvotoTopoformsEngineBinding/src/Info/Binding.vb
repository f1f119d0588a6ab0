' Holds the settings of one binding, read from an XML element, and converts values between a data
' source and a form item. The base class reads a fixed set of attributes into a hashtable. It can
' also build a lookup table from a referenced node, which FormatValue and DeformatValue then use
' to swap values. Property adds reflection: BindingValue reads or writes a named property on a
' data row, or on the managed table when no row is given, and ItemValue does the same on the bound
' item. Parameters for those calls are parsed from attribute strings. Create must run before any
' other member.
Imports System.Windows.Forms

Namespace Info

#Region " Classes "

    Public Class [Object]
        Implements IObject

#Region " Members "

        Protected m_pParent As Welvoto.Topoforms.Engine.IObject
        Protected m_pXmlElement As Xml.XmlElement
        ''' <summary>
        ''' Attribute values keyed by attribute name, filled by Create and read through Attribute
        ''' and Identifier.
        ''' </summary>
        Protected m_pAttributes As New Hashtable

        ''' <summary>
        ''' Stays Nothing unless Create found a lookup node and an instance could be created; when
        ''' set, FormatValue and DeformatValue route values through it.
        ''' </summary>
        Protected m_pLookupTable As Tool.ILookupTable

#End Region

#Region " Methods "

        ''' <summary>
        ''' Parent and element are stored before attributes are read, because Identifier and error
        ''' reporting depend on m_pXmlElement. Two of these defaults drive later behaviour:
        ''' null_value (DBNull) is the substitute in FormatValue, and culture is used there to parse
        ''' dates.
        ''' </summary>
        Public Overridable Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As Xml.XmlElement) Implements Welvoto.Topoforms.Engine.IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement

            With New API.XML(XMLElement)
                .SetAttribute(m_pAttributes, "format", String.Empty, "empty")
                .SetAttribute(m_pAttributes, "culture", "fr-CH", "empty")
                .SetAttribute(m_pAttributes, "null_value", DBNull.Value, "empty")
                .SetAttribute(m_pAttributes, "auto_update", False, "boolean")
                .SetAttribute(m_pAttributes, "description", String.Empty, "empty")
                .SetAttribute(m_pAttributes, "validate", False, "boolean")
                ' The lookup node is optional; CreateLookupTable does nothing when it receives
                ' Nothing.
                CreateLookupTable(.LoadReferenceTag("lookup_table_node", False, False, True))
            End With
        End Sub
        ''' <summary>
        ''' Only the lookup table is released; the attributes and element references are kept.
        ''' </summary>
        Public Overridable Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy
            If Not (m_pLookupTable Is Nothing) Then m_pLookupTable.Destroy()
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Order of preference is identifier, then name, then the element's tag name; the last step
        ''' fails if Create was never called.
        ''' </summary>
        Public Overridable ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
            Get
                If m_pAttributes.Contains("identifier") Then Return m_pAttributes("identifier")
                If m_pAttributes.Contains("name") Then Return m_pAttributes("name")
                Return m_pXmlElement.Name
            End Get
        End Property
        ''' <summary>
        ''' Returns the default both for a missing key and for any error, such as a Nothing name,
        ''' which Hashtable.Contains rejects.
        ''' </summary>
        Public ReadOnly Property [Attribute](ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
            Get
                Try
                    If Not m_pAttributes.Contains(Name) Then Return [default]
                    Return m_pAttributes(Name)
                Catch
                    Return [default]
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The base binding has no value source; Property overrides these members, and callers on
        ''' the base type get NotSupportedException.
        ''' </summary>
        Public Overridable Property BindingValue(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal autoUpdate As Boolean = True) As Object Implements Info.IObject.BindingValue
            Get
                Throw New NotSupportedException
            End Get
            Set(ByVal Value As Object)
                Throw New NotSupportedException
            End Set
        End Property
        Public Overridable ReadOnly Property BindingNullValue() As Object Implements Info.IObject.BindingNullValue
            Get
                Throw New NotSupportedException
            End Get
        End Property
        Public Overridable Property ItemValue(ByVal bindingObject As Object) As Object Implements Info.IObject.ItemValue
            Get
                Throw New NotSupportedException
            End Get
            Set(ByVal Value As Object)
                Throw New NotSupportedException
            End Set
        End Property
        ''' <summary>
        ''' The row is ignored; the text comes only from the description attribute.
        ''' </summary>
        Public Overridable ReadOnly Property Description(ByVal row As Data.IRow) As String Implements Info.IObject.Description
            Get
                Return [Attribute]("description", String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' The base returns Nothing and leaves propagate as the caller passed it.
        ''' </summary>
        Public Overridable Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Info.IObject.GetInfoRow
            Return Nothing
        End Function

#End Region

#Region " Protected "

        Protected ReadOnly Property Format() As String
            Get
                Return [Attribute]("format", String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' Steps: the lookup replaces the value, or, without one, DBNull or "" becomes null_value;
        ''' then the format attribute is applied. Example: no lookup, no format, Value "True" gives
        ''' Boolean True, and Value "" gives DBNull under the default null_value. Any exception
        ''' returns rValue as it stood at that point, which may already be substituted.
        ''' </summary>
        Protected Function FormatValue(ByVal Value As Object) As Object
            Dim rValue As Object = Value

            Try
                If Not (m_pLookupTable Is Nothing) Then
                    rValue = m_pLookupTable.ReplaceValue(Value)
                Else
                    If TypeOf (rValue) Is System.DBNull Then
                        rValue = [Attribute]("null_value")
                    ElseIf (TypeOf (rValue) Is String) AndAlso (rValue = String.Empty) Then
                        rValue = [Attribute]("null_value")
                    End If
                End If

                If Me.Format = String.Empty Then
                    If TypeOf (rValue) Is System.DBNull Then
                        Return rValue
                    ElseIf (LCase(rValue) = "false") Then
                        Return False
                    ElseIf (LCase(rValue) = "true") Then
                        Return True
                    Else
                        Return rValue
                    End If
                Else
                    ' A format starting with "{" is a composite format string; for example
                    ' "{0:N2}" with 3.5 gives "3.50".
                    If (Left(Me.Format, 1) = "{") Then
                        Try
                            Return String.Format(Format, rValue)
                        Catch
                            Return String.Format(Format, rValue.ToString)
                        End Try
                    ElseIf Left(Me.Format, 1) = "#" Then
                        If TypeOf (rValue) Is System.DBNull Then
                            Return String.Empty
                        ElseIf (rValue.ToString = "@Now") Then
                            rValue = DateTime.Now
                        ElseIf (TypeOf (Value) Is System.DBNull) Then
                            rValue = DateTime.Parse(CStr(rValue), New Globalization.CultureInfo(Me.Attribute("culture").ToString))
                        End If

                        If Me.Format.Length > 1 Then
                            Return CDate(rValue).ToString(Format.Substring(1))
                        Else
                            Return rValue
                        End If
                    Else
                        Return rValue
                    End If
                End If
            Catch
                Return rValue
            End Try
        End Function
        ''' <summary>
        ''' Undoes only the lookup replacement, not null substitution or formatting.
        ''' </summary>
        Protected Function DeformatValue(ByVal Value As Object) As Object
            If (m_pLookupTable Is Nothing) Then Return Value
            Return m_pLookupTable.SourceValue(Value)
        End Function

        Protected Sub CreateLookupTable(ByVal xmlElement As Xml.XmlElement)
            If (xmlElement Is Nothing) Then Exit Sub

            With New API.XML(xmlElement)
                ' The class is named by the node's assembly_name and class_name attributes; the
                ' lookup gets this object as parent and the same node.
                m_pLookupTable = .CreateInstance("assembly_name", "class_name", Nothing)
                If Not (m_pLookupTable Is Nothing) Then m_pLookupTable.Create(Me, xmlElement)
            End With
        End Sub

#End Region

    End Class

    Public Class [Property]
        Inherits [Object]
        Implements [Info].IProperty

#Region " Methods "

        ''' <summary>
        ''' The base Create runs first so the common attributes and lookup table exist before the
        ''' six property attributes are added.
        ''' </summary>
        Public Overrides Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement)
            MyBase.Create(Parent, XMLElement)

            With New API.XML(XMLElement)
                .SetAttribute(m_pAttributes, "binding_property_name", Nothing, "empty")
                .SetAttribute(m_pAttributes, "binding_property_parameters", Nothing, "empty")
                .SetAttribute(m_pAttributes, "binding_property_change_event", Nothing, "empty")
                .SetAttribute(m_pAttributes, "item_property_name", Nothing, "empty")
                .SetAttribute(m_pAttributes, "item_property_parameters", Nothing, "empty")
                .SetAttribute(m_pAttributes, "item_property_change_event", Nothing, "empty")
            End With
        End Sub
        Public Overrides Sub Destroy()
            MyBase.Destroy()
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Every exception inside this getter, including the AppExceptions raised below, is caught
        ''' by the outer handler. The getter therefore reports failure only by returning the
        ''' formatted null_value. Values that are read succeed raw, without FormatValue.
        ''' </summary>
        Public Overrides Property BindingValue(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal autoUpdate As Boolean = True) As Object
            Get
                Try
                    ' Parameters are resolved against the row, so bracketed entries read row
                    ' properties; with a Nothing row they become Nothing.
                    Dim Params() As Object = Me.BindingPropertyParameters(pRow)

                    ' With no row, the property is read from the managed table instead; with no
                    ' table either, the formatted null value is returned.
                    If pRow Is Nothing Then
                        Dim pTable As Welvoto.Topoforms.Engine.Data.ITable = ManagedTable
                        If (pTable Is Nothing) Then Return MyBase.FormatValue([Attribute]("null_value"))

                        Dim rType As System.Type = pTable.GetType
                        Dim rPropertyInfo As Reflection.PropertyInfo = GetProperty(BindingPropertyName, rType, Params)

                        If rPropertyInfo Is Nothing Then Throw New API.AppException(ResMan.GetString("ERR_INFO_PROPERTY_PROPERTY_NAME_DOES_NOT_EXIST_").Replace("%0", BindingPropertyName).Replace("%1", rType.Name), m_pXmlElement, MessageBoxIcon.Exclamation)

                        Try
                            Return rPropertyInfo.GetValue(pTable, Params)
                        Catch ex As Exception
                            Throw New API.AppException(ex, ResMan.GetString("ERR_INFO_PROPERTY_PROPERTY_INVOKE_ERROR_").Replace("%0", BindingPropertyName).Replace("%1", rType.Name), m_pXmlElement, MessageBoxIcon.Exclamation)
                        End Try
                    Else
                        Dim rType As System.Type = pRow.GetType
                        Dim rPropertyInfo As Reflection.PropertyInfo = GetProperty(BindingPropertyName, rType, Params)

                        If rPropertyInfo Is Nothing Then Throw New API.AppException(ResMan.GetString("ERR_INFO_PROPERTY_PROPERTY_NAME_DOES_NOT_EXIST_").Replace("%0", BindingPropertyName).Replace("%1", rType.Name), m_pXmlElement, MessageBoxIcon.Exclamation)

                        Try
                            Return rPropertyInfo.GetValue(pRow, Params)
                        Catch ex As Exception
                            Throw New API.AppException(ex, ResMan.GetString("ERR_INFO_PROPERTY_PROPERTY_INVOKE_ERROR_").Replace("%0", BindingPropertyName).Replace("%1", rType.Name), m_pXmlElement, MessageBoxIcon.Exclamation)
                        End Try
                    End If
                Catch
                    Return MyBase.FormatValue([Attribute]("null_value"))
                End Try
            End Get
            Set(ByVal Value As Object)
                ' Write failures are silent: a Nothing row, a missing or read-only property, or a
                ' setter exception all leave the target unchanged. The value is written without
                ' DeformatValue.
                Try
                    Dim rType As System.Type = pRow.GetType
                    Dim Params() As Object = Me.BindingPropertyParameters(pRow)
                    Dim rPropertyInfo As Reflection.PropertyInfo = GetProperty(BindingPropertyName, rType, Params)

                    If Not (rPropertyInfo Is Nothing) AndAlso (rPropertyInfo.CanWrite) Then
                        rPropertyInfo.SetValue(pRow, Value, Params)
                    End If
                Catch
                End Try
            End Set
        End Property
        Public Overrides ReadOnly Property BindingNullValue() As Object
            Get
                Return MyBase.FormatValue([Attribute]("null_value"))
            End Get
        End Property

        Public ReadOnly Property BindingPropertyName() As String
            Get
                Return [Attribute]("binding_property_name")
            End Get
        End Property
        ''' <summary>
        ''' Parameters are parsed with no object, so a bracketed first entry yields "". Only the
        ''' first entry is returned; for example "abc,def" gives "abc".
        ''' </summary>
        Public ReadOnly Property BindingPropertyParameter() As String Implements [Info].IField.BindingPropertyParameter
            Get
                Dim parameters() As Object = BindingPropertyParameters(Nothing)
                If parameters.Length > 0 AndAlso Not (parameters(0) Is Nothing) Then Return parameters(0).ToString
                Return String.Empty
            End Get
        End Property
        ''' <summary>
        ''' A parse failure yields an empty array instead of an exception.
        ''' </summary>
        Public ReadOnly Property BindingPropertyParameters(ByVal pRow As Welvoto.Topoforms.Engine.Data.IRow) As Object()
            Get
                Try
                    Return GetParameters([Attribute]("binding_property_parameters"), pRow)
                Catch
                    Return New String() {}
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Falls back to the property name plus "Changed"; for example "Text" gives "TextChanged".
        ''' </summary>
        Public ReadOnly Property BindingPropertyChangeEvent() As String
            Get
                If m_pAttributes.Contains("binding_property_change_event") Then Return m_pAttributes("binding_property_change_event")
                Return BindingPropertyName & "Changed"
            End Get
        End Property

        Public Overrides Property ItemValue(ByVal bindingObject As Object) As Object
            Get
                ' The lookup is by name only, so overloaded names and a Nothing item raise
                ' exceptions here, which the helper GetProperty would catch; a missing property
                ' gives Nothing.
                Dim rPropertyInfo As Reflection.PropertyInfo = bindingObject.GetType.GetProperty(Me.ItemPropertyName)

                If Not (rPropertyInfo Is Nothing) Then
                    Return rPropertyInfo.GetValue(bindingObject, Me.ItemPropertyParameters(bindingObject))
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As Object)
                ' A Nothing value is rejected with an assertion, so this setter cannot clear an
                ' item property to Nothing.
                If (Value Is Nothing) Then Trace.Assert(False, "Value is nothing") : Exit Property

                Dim disabled As Boolean = False

                ' Writes to Enabled or ReadOnly are skipped when the item exposes an
                ' AlwaysDisabled property that reads True. That property is read with the item
                ' parameters.
                If (Me.ItemPropertyName = "Enabled") Or (Me.ItemPropertyName = "ReadOnly") Then
                    Dim rDisabledPropertyInfo As Reflection.PropertyInfo = bindingObject.GetType.GetProperty("AlwaysDisabled")

                    If Not (rDisabledPropertyInfo Is Nothing) Then
                        disabled = CBool(rDisabledPropertyInfo.GetValue(bindingObject, Me.ItemPropertyParameters(bindingObject)))
                    End If

                    If (disabled) Then
                        Exit Property
                    End If
                End If

                ' A missing item property is ignored.
                Dim rPropertyInfo As Reflection.PropertyInfo = bindingObject.GetType.GetProperty(Me.ItemPropertyName)

                If Not (rPropertyInfo Is Nothing) Then
                    rPropertyInfo.SetValue(bindingObject, Value, Me.ItemPropertyParameters(bindingObject))
                End If
            End Set
        End Property
        Public ReadOnly Property ItemPropertyName() As String Implements [Info].IField.ItemPropertyName
            Get
                Return [Attribute]("item_property_name")
            End Get
        End Property
        ''' <summary>
        ''' Parameters are resolved against the bound item, so bracketed names read that item's
        ''' properties.
        ''' </summary>
        Public ReadOnly Property ItemPropertyParameters(ByVal bindingObject As Object) As Object() Implements [Info].IProperty.ItemPropertyParameters
            Get
                Try
                    Return GetParameters([Attribute]("item_property_parameters"), bindingObject)
                Catch
                    Return New String() {}
                End Try
            End Get
        End Property
        Public ReadOnly Property ItemPropertyChangeEvent() As String Implements [Info].IField.ItemPropertyChangeEvent
            Get
                If m_pAttributes.Contains("item_property_change_event") Then Return m_pAttributes("item_property_change_event")
                Return ItemPropertyName & "Changed"
            End Get
        End Property

#End Region

#Region " Protected "

        ''' <summary>
        ''' First tries a lookup by name alone. Type.GetProperty throws AmbiguousMatchException when
        ''' indexers share the name, and only then are the parameters' runtime types used to pick an
        ''' overload. A name that simply does not exist returns Nothing without the typed retry, as
        ''' does an ambiguity with no parameters.
        ''' </summary>
        Protected Overloads Function GetProperty(ByVal propertyName As String, ByVal objectType As System.Type, ByVal parameters() As Object) As Reflection.PropertyInfo
            If (objectType Is Nothing) Then Return Nothing

            Dim propertyInfo As Reflection.PropertyInfo = Nothing

            Try
                propertyInfo = objectType.GetProperty(propertyName)
            Catch
                Try
                    If Not (parameters Is Nothing) AndAlso (parameters.Length > 0) Then
                        Dim types(parameters.Length - 1) As System.Type
                        For i As Integer = 0 To parameters.Length - 1
                            If (parameters(i) Is Nothing) Then
                                ' A Nothing argument has no runtime type, so Object stands in for
                                ' its slot.
                                types(i) = System.Type.GetType("System.Object", False)
                            Else
                                types(i) = parameters(i).GetType
                            End If
                        Next
                        propertyInfo = objectType.GetProperty(propertyName, types)
                    End If
                Catch
                End Try
            End Try

            Return propertyInfo
        End Function
        ''' <summary>
        ''' Syntax: comma-separated entries, each "value" or "value:type". A blank entry becomes
        ''' Nothing, and "[Name]" reads property Name from the object. Example: "[Id]:Integer, ,
        ''' abc" gives the converted Id, then Nothing, then "abc". Values cannot contain commas or
        ''' colons, because both are separators.
        ''' </summary>
        Protected Overloads Function GetParameters(ByVal parameters As String, ByVal [object] As Object) As Object()
            If (parameters Is Nothing) OrElse (parameters = String.Empty) Then Return New Object() {}

            Dim result As New ArrayList
            For Each v As String In parameters.Split(",")
                v = v.Trim()
                If (v = String.Empty) Then
                    result.Add(Nothing)
                Else
                    Dim split() As String = v.ToString.Split(":")
                    Dim r As Object = split(0)

                    ' With no object to read from, a bracketed entry becomes Nothing, and Nothing
                    ' is what gets converted when a type suffix is present.
                    If split(0).StartsWith("[") Then
                        If ([object] Is Nothing) Then
                            r = Nothing
                        Else
                            Dim s As String = r.ToString
                            ' Removes the first and last characters, so "[Id]" gives "Id". A lone
                            ' "[" makes Substring throw; the calling properties then return an
                            ' empty array.
                            s = s.Substring(1, s.Length - 2)
                            ' Nested lookups pass no parameters, so a bracketed name cannot reach
                            ' an indexed property.
                            Dim rPropertyInfo As Reflection.PropertyInfo = GetProperty(s, [object].GetType, Nothing)
                            If (rPropertyInfo Is Nothing) Then
                                r = Nothing
                            Else
                                r = rPropertyInfo.GetValue([object], Nothing)
                            End If
                        End If
                    End If

                    If split.Length > 1 Then
                        ' The text after the colon names the target type passed to ConvertValue;
                        ' anything after a second colon is ignored.
                        result.Add(API.XML.ConvertValue(r, split(1), Nothing))
                    Else
                        result.Add(r)
                    End If
                End If
            Next

            Return result.ToArray
        End Function

#End Region

    End Class

#End Region

End Namespace
