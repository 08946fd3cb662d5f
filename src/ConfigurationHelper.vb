Option Strict On
Option Explicit On 


Imports System.Xml

Friend Class ConfigurationHelper

  Private _section As XmlNode

  Sub New(ByVal configSection As XmlNode)
    _section = configSection
  End Sub

  ' ConfigurationHelper.GetBooleanAttribute() gets the value of the named
  ' attribute and returns it as a boolean
  Function GetBooleanAttribute(ByVal name As String) As Boolean
    ' Matching ignores case; a missing attribute or any value other than "true" or "yes", such
    ' as "1", yields False.
    Dim val As String = GetStringAttribute(name)
    val = val.ToLower

    If (("true" = val) OrElse ("yes" = val)) Then
      Return True
    End If

    Return False
  End Function

  ' ConfigurationHelper.GetIntegerAttribute() returns the named
  ' attribute's value as an integer
  Function GetIntegerAttribute(ByVal name As String) As Integer
    Dim val As String = GetStringAttribute(name)

    ' The attribute must be present and hold a whole number; an empty or non-numeric value makes
    ' Parse throw.
    Return Integer.Parse(val)
  End Function

  ' ConfigurationHelper.GetStringAttribute() returns the string value
  ' of the named attribute.  If the attribute doesn't exist, an
  '  empty string is returned.
  Function GetStringAttribute(ByVal name As String) As String
    Dim node As XmlAttribute = _section.Attributes(name)

    If (Nothing Is node) Then
      Return String.Empty
    End If

    Return node.Value
  End Function


End Class
