' Stand-in for ArcObjects (ESRI.ArcGIS.esriSystem): plain managed classes that let the project's
' code run where ArcObjects is not installed. Only the members the callers use.
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Interface IUID
        ''' <summary>A GUID in braces ("{...}") or a ProgId ("Namespace.Class").</summary>
        Property Value() As Object
        Property SubType() As Integer
    End Interface

    ''' <summary>Holds a class GUID or ProgId; the host finds extensions and layers by it.</summary>
    <ComImport, Guid("14762277-C480-4FD6-8038-D9FAAC832DFE"), CoClass(GetType(UIDClass))>
    Public Interface UID
        Inherits IUID
    End Interface

    Public Class UIDClass
        Implements UID
        Private m_value As Object
        Private m_subType As Integer

        Public Property Value() As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(ByVal v As Object)
                ' A Guid assigned to Value is stored as its braced, upper-case string, the same
                ' form as a GUID given as text, so Matches and ToString see one form. Any other
                ' value, such as a ProgId, is stored as given.
                If v IsNot Nothing AndAlso TypeOf v Is Guid Then v = CType(v, Guid).ToString("B").ToUpperInvariant()
                m_value = v
            End Set
        End Property

        Public Property SubType() As Integer Implements IUID.SubType
            Get
                Return m_subType
            End Get
            Set(ByVal v As Integer)
                m_subType = v
            End Set
        End Property

        ''' <summary>True when Value names the type t, by its GUID or its full name / ProgId.</summary>
        Public Function Matches(ByVal t As Type) As Boolean
            If m_value Is Nothing OrElse t Is Nothing Then Return False
            Dim s As String = CStr(m_value).Trim()
            ' Braced text is treated only as a GUID and compared with the type's GUID. A braced
            ' string that does not parse gives False without any name match being tried.
            If s.StartsWith("{") Then
                Dim g As Guid
                If Guid.TryParse(s, g) Then Return t.GUID = g
                Return False
            End If
            ' Other text is matched, ignoring case, against the type's full name or any ProgId
            ' attribute declared on the type itself. For example, "esriCore.SelectFeaturesTool"
            ' matches SelectFeaturesTool through its ProgId, although its full name is
            ' ESRI.ArcGIS.ArcMapUI.SelectFeaturesTool.
            If String.Equals(t.FullName, s, StringComparison.OrdinalIgnoreCase) Then Return True
            For Each a As ProgIdAttribute In t.GetCustomAttributes(GetType(ProgIdAttribute), False)
                If String.Equals(a.Value, s, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Public Overrides Function ToString() As String
            Return CStr(m_value)
        End Function
    End Class


    Public Interface IPropertySet
        ReadOnly Property Count() As Integer
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Function GetProperty(ByVal Name As String) As Object
        Sub GetAllProperties(ByRef names As Object, ByRef values As Object)
        Sub RemoveProperty(ByVal Name As String)
    End Interface

    ''' <summary>Named values; names compare without case, GetProperty of a missing name throws.</summary>
    <ComImport, Guid("A82C4B11-17EE-4B27-8172-7AD6A0E75112"), CoClass(GetType(PropertySetClass))>
    Public Interface PropertySet
        Inherits IPropertySet
    End Interface

    Public Class PropertySetClass
        Implements PropertySet
        Private ReadOnly m_names As New List(Of String)
        Private ReadOnly m_values As New List(Of Object)

        Public ReadOnly Property Count() As Integer Implements IPropertySet.Count
            Get
                Return m_names.Count
            End Get
        End Property

        Private Function IndexOf(ByVal name As String) As Integer
            Return m_names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IPropertySet.SetProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then
                m_names.Add(Name) : m_values.Add(Value)
            Else
                m_values(i) = Value
            End If
        End Sub

        Public Function GetProperty(ByVal Name As String) As Object Implements IPropertySet.GetProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then Throw New COMException("Property not found: " & Name)
            Return m_values(i)
        End Function

        Public Sub GetAllProperties(ByRef names As Object, ByRef values As Object) Implements IPropertySet.GetAllProperties
            names = m_names.Cast(Of Object)().ToArray()
            values = m_values.ToArray()
        End Sub

        Public Sub RemoveProperty(ByVal Name As String) Implements IPropertySet.RemoveProperty
            Dim i As Integer = IndexOf(Name)
            If i >= 0 Then m_names.RemoveAt(i) : m_values.RemoveAt(i)
        End Sub
    End Class


    Public Interface IArray
        ReadOnly Property Count() As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub RemoveAll()
    End Interface

    Public Class ArrayClass
        Implements IArray
        Private ReadOnly m_items As New List(Of Object)
        Public ReadOnly Property Count() As Integer Implements IArray.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return m_items(index)
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            m_items.Add(unk)
        End Sub
        Public Sub RemoveAll() Implements IArray.RemoveAll
            m_items.Clear()
        End Sub
    End Class

    Public Interface ILongArray
        ReadOnly Property Count() As Integer
        ReadOnly Property Element(ByVal index As Integer) As Integer
        Sub Add(ByVal value As Integer)
    End Interface

    Public Class LongArrayClass
        Implements ILongArray
        Private ReadOnly m_items As New List(Of Integer)
        Public ReadOnly Property Count() As Integer Implements ILongArray.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal index As Integer) As Integer Implements ILongArray.Element
            Get
                Return m_items(index)
            End Get
        End Property
        Public Sub Add(ByVal value As Integer) Implements ILongArray.Add
            m_items.Add(value)
        End Sub
    End Class

    Public Interface IEnumBSTR
        Sub Reset()
        ''' <summary>Next string, Nothing after the last.</summary>
        Function [Next]() As String
    End Interface

    Public Class EnumBSTRClass
        Implements IEnumBSTR
        Private ReadOnly m_items As New List(Of String)
        Private m_pos As Integer
        Public Sub New()
        End Sub
        Public Sub New(ByVal items As IEnumerable(Of String))
            m_items.AddRange(items)
        End Sub
        Public Sub Add(ByVal s As String)
            m_items.Add(s)
        End Sub
        Public Sub Reset() Implements IEnumBSTR.Reset
            m_pos = 0
        End Sub
        Public Function [Next]() As String Implements IEnumBSTR.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
    End Class

    Public Interface ISet
        ReadOnly Property Count() As Integer
        Sub Add(ByVal unk As Object)
        Sub Reset()
        ''' <summary>Next element, Nothing after the last.</summary>
        Function [Next]() As Object
    End Interface

    Public Class SetClass
        Implements ISet
        Private ReadOnly m_items As New List(Of Object)
        Private m_pos As Integer
        Public ReadOnly Property Count() As Integer Implements ISet.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            If Not m_items.Contains(unk) Then m_items.Add(unk)
        End Sub
        Public Sub Reset() Implements ISet.Reset
            m_pos = 0
        End Sub
        Public Function [Next]() As Object Implements ISet.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
    End Class

    ''' <summary>Implemented by extensions the host loads (the project's own extension class).</summary>
    Public Interface IExtension
        ReadOnly Property Name() As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IExtensionConfig
        ReadOnly Property ProductName() As String
        ReadOnly Property Description() As String
        Property State() As esriExtensionState
    End Interface

    Public Interface IClone
        Function Clone() As IClone
    End Interface

End Namespace

Namespace ESRI.ArcGIS.esriSystem
    ''' <summary>Enumerates object IDs; Next returns -1 after the last.</summary>
    Public Interface IEnumIDs
        Sub Reset()
        Function [Next]() As Integer
    End Interface
End Namespace
