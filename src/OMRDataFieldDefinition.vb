''' <summary>
''' Immutable description of a data field, holding a key, category, display name and design-time
''' placeholder. The constructor turns Nothing into empty strings and trims the key, category and
''' display name, but stores the placeholder untrimmed, so its surrounding spaces are kept.
''' </summary>
Public NotInheritable Class OMRDataFieldDefinition
  Private _Key As String
  Private _Category As String
  Private _DisplayName As String
  Private _DesignTimePlaceholder As String

  Public Sub New(ByVal key As String, ByVal category As String, ByVal displayName As String, designTimePlaceholder As String)
    _Key = (If(key, String.Empty)).Trim()
    _Category = (If(category, String.Empty)).Trim()
    _DisplayName = (If(displayName, String.Empty)).Trim()
    _DesignTimePlaceholder = If(designTimePlaceholder, String.Empty)
  End Sub

  Public ReadOnly Property Key As String
    Get
      Return _Key
    End Get
  End Property

  Public ReadOnly Property Category As String
    Get
      Return _Category
    End Get
  End Property

  Public ReadOnly Property DisplayName As String
    Get
      Return _DisplayName
    End Get
  End Property

  Public ReadOnly Property DesignTimePlaceholder As String
    Get
      Return _DesignTimePlaceholder
    End Get
  End Property
End Class
