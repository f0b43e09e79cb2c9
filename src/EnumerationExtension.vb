Imports System
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Markup

Public Class EnumerationExtension
    Inherits System.Windows.Markup.MarkupExtension
    Private _enumType As Type
    Public Property EnumType() As Type
        Get
            Return Me._enumType
        End Get

        Private Set(value As Type)
            ' Equal types are skipped, so a repeated set never reaches the enum check; a
            ' Nullable(Of T) is unwrapped first, so a nullable enum type can be passed and is
            ' stored as its enum.
            If Not (Me._enumType = value) Then
                value = If(Nullable.GetUnderlyingType(value), value)
                If Not value.IsEnum Then Throw New ArgumentException("Type must be an Enum.")
                Me._enumType = value
            End If
        End Set
    End Property

    Public Sub New(ByVal newEnumType As Type)
        If newEnumType Is Nothing Then
            Throw New ArgumentNullException("newEnumType")
        End If

        Me.EnumType = newEnumType
    End Sub

    ''' <summary>
    ''' Builds one member per enum value, sorted by value, using the DescriptionAttribute text when
    ''' present or else the value's name, so a value tagged with a description shows that text.
    ''' </summary>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Dim enumValues As Array = [Enum].GetValues(EnumType)

        Return (From enumValue As Object In enumValues.Cast(Of Object)()
                Order By enumValue
                Select New EnumerationMember() With {
                        .Value = enumValue,
                        .Description = GetDescription(enumValue)}).ToArray()
    End Function

    Protected Function GetDescription(enumValue As Object) As String
        ' Looks up the field whose name matches the value and reads only the DescriptionAttribute
        ' declared on it, not inherited ones.
        Dim descAttr As DescriptionAttribute = TryCast(EnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault(), DescriptionAttribute)

        Return If(descAttr Is Nothing, enumValue.ToString(), descAttr.Description)
    End Function

    Class EnumerationMember
        Public Property Description() As String
        Public Property Value() As Object

        Public Sub New(enumValue As Object)
            Me.Value = enumValue
            Me.Description = EnumFunctions.GetEnumDescription(Me.Value)
        End Sub

        Public Sub New()
        End Sub
    End Class
End Class


Public Class EnumerationExtensionNonNegative
    Inherits EnumerationExtension
    Public Sub New(newEnumType As Type)
        MyBase.New(newEnumType)
    End Sub

    ''' <summary>
    ''' Unlike the base, the result keeps GetValues order instead of re-sorting, and values below
    ''' zero are dropped; the comparison with zero relies on late binding of the boxed enum.
    ''' </summary>
    Public Overloads Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Dim enumValues As Array = [Enum].GetValues(EnumType)

        Return (From enumValue As Object In enumValues.Cast(Of Object)()
                Where enumValue >= 0
                Select New EnumerationMember() With {
                        .Value = enumValue,
                        .Description = GetDescription(enumValue)}).ToArray()
    End Function

End Class
