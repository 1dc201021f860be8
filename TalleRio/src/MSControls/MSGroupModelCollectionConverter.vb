Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Turns an MSGroupModelCollection into its text and back, so that a window's .resx can hold
''' the grouping levels of its list views as a plain value.
''' </summary>
Public Class MSGroupModelCollectionConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        Return destinationType Is GetType(String) OrElse MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then Return MSGroupModelCollection.DaTesto(CStr(value))
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is MSGroupModelCollection Then Return value.ToString()
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class
