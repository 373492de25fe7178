' Gives a property grid a drop-down limited to the three tag-picture sizes as text, matching
' OMRTagPictureService.ValidSize. Because the standard values are exclusive, no other value can be
' typed in.
Imports System.ComponentModel

Public NotInheritable Class OMRTagPictureSizeConverter
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Return New TypeConverter.StandardValuesCollection(New String() {"64 x 64", "128 x 128", "216 x 216"})
    End Function
End Class
