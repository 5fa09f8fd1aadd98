' Provides WPF binding helpers. A one-way converter shows a path as its bare file name, and markup
' extensions turn an enum type into an array of value/description pairs for list controls.
' EnumerationExtension normalises a Nullable enum to its underlying enum when it is constructed.
' ProvideValue then sorts the values, and GetDescription prefers a DescriptionAttribute over the
' member name. The non-negative subclass reuses the description lookup but drops negative values
' and does not sort.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Public Class FilenameValueConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is String Then
            ' For example, "C:\Audio\jingle.wav" becomes "jingle". Non-strings return UnsetValue,
            ' so the binding falls back to its fallback or default value.
            Return IO.Path.GetFileNameWithoutExtension(value)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    ''' <summary>
    ''' Converting back is not supported, so the binding is effectively one-way.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return DependencyProperty.UnsetValue
    End Function
End Class

''' <summary>
''' Extension class to populate a combobox list with enumerated entries.
''' </summary>
''' <remarks></remarks>
Public Class EnumerationExtension
    Inherits MarkupExtension
    Public Class EnumerationMember
        Public Property Description As String
        Public Property Value As Object
        Public Sub New(enumValue As Object)
            Me.Value = enumValue
            Description = EnumFunctions.GetEnumDescription(Value)
        End Sub
        ''' <summary>
        ''' Used by ProvideValue, which fills in Value and Description through an object
        ''' initializer.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class
    Private _enumType As Type
    Public Property EnumType() As Type
        Get
            Return Me._enumType
        End Get
        Private Set(value As Type)
            If _enumType <> value Then
                ' A Nullable enum type is accepted. Its underlying enum is checked and stored,
                ' so the members can be listed.
                Dim enumType As Type = Nullable.GetUnderlyingType(value)

                If enumType Is Nothing Then enumType = value
                If enumType.IsEnum = False Then Throw New ArgumentException("Type must be an Enum.")

                ' The stored type is always the underlying enum, so EnumType never returns the
                ' Nullable wrapper.
                _enumType = enumType
            End If
        End Set
    End Property
    Public Sub New(newEnumType As Type)
        If newEnumType Is Nothing Then Throw New ArgumentNullException("newEnumType")
        EnumType = newEnumType
    End Sub
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Dim enumValues As IEnumerable(Of Object)
        ' Enum.GetValues orders values by unsigned magnitude, so negatives come last. OrderBy then
        ' compares the actual values: -1, 0, 1 comes out as -1, 0, 1 rather than 0, 1, -1.
        enumValues = [Enum].GetValues(EnumType).Cast(Of Object)()
        Return enumValues.OrderBy(Function(enumValue) enumValue).Select(Function(enumValue) New EnumerationMember() With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray
    End Function
    Protected Function GetDescription(enumValue As Object) As String
        ' The field is found by the value's name; each value here comes from Enum.GetValues, so a
        ' named field exists for it.
        Dim descriptionAttribute As DescriptionAttribute = TryCast(EnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault(), DescriptionAttribute)
        If descriptionAttribute Is Nothing Then Return enumValue.ToString()
        Return descriptionAttribute.Description
    End Function
End Class

Public Class EnumerationExtensionNonNegative
    Inherits EnumerationExtension

    Public Sub New(ByVal newEnumType As Type)
        MyBase.New(newEnumType)
    End Sub

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Dim enumValues As IEnumerable(Of Object) = [Enum].GetValues(EnumType).Cast(Of Object)()
        ' Keeps values whose numeric value is zero or more, in GetValues order. For example, -1,
        ' 0, 2 yields 0 and 2.
        Return enumValues.Where(Function(enumValue) enumValue >= 0).Select(Function(enumValue) New EnumerationMember() With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray()
    End Function
End Class
