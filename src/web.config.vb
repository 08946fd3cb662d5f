' ProcessViewerConfiguration carries the viewer's enabled flag, local-only flag, history size and
' permitted hosts. ProcessViewerSectionHandler builds one from the section's XML attributes
' through ConfigurationHelper and returns it to the configuration system.
Option Strict On
Option Explicit On 


Imports System.Configuration
Imports System.Xml

  
Friend Class ProcessViewerConfiguration

  Private _enabled As Boolean
  Private _localOnly As Boolean
  Private _requestLimit As Integer
  Private _permittedHosts As String()

  Friend Sub New()
    ' Defaults are enabled, local only, 100 history entries and no host list.
    Me.New(True, True, 100, Nothing)
  End Sub

  Friend Sub New(ByVal enabled As Boolean, _
                 ByVal isLocalOnly As Boolean, _
                 ByVal requestLimit As Integer, _
                 ByVal permittedHosts As String())
    _enabled = enabled
    _localOnly = isLocalOnly
    _requestLimit = requestLimit
    _permittedHosts = permittedHosts
  End Sub

  Friend Property Enabled() As Boolean
    Get
      Return _enabled
    End Get
    Set(ByVal Value As Boolean)
      _enabled = Value
    End Set
  End Property

  Friend Property LocalOnly() As Boolean
    Get
      Return _localOnly
    End Get
    Set(ByVal Value As Boolean)
      _localOnly = Value
    End Set
  End Property

  Friend Property RequestLimit() As Integer
    Get
      Return _requestLimit
    End Get
    Set(ByVal Value As Integer)
      _requestLimit = Value
    End Set
  End Property

  Friend Property PermittedHosts() As String()
    Get
      Return _permittedHosts
    End Get
    Set(ByVal Value As String())
      _permittedHosts = Value
    End Set
  End Property

End Class

Public Class ProcessViewerSectionHandler
  Implements IConfigurationSectionHandler

  Function Create(ByVal parent As Object, _
                  ByVal configContext As Object, _
                  ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
    ' creates a new configuration object
    Dim config As New ProcessViewerConfiguration
    ' Use the helper class to access the attributes in the web.config
    Dim helper As New ConfigurationHelper(section)

    ' load attributes from the web.config
    config.Enabled = helper.GetBooleanAttribute("enabled")
    ' Both flags are assigned even when their attribute is absent, which reads as False, so the
    ' constructor's True defaults are replaced.
    config.LocalOnly = helper.GetBooleanAttribute("localOnly")

    Dim requestLimit As Integer = helper.GetIntegerAttribute("requestLimit")
    ' Larger values are ignored and the default 100 stays, e.g. 250 yields 100 while 20 yields 20.
    If (requestLimit <= 100) Then
      config.RequestLimit = requestLimit
    End If

    ' Each comma and each space is a separator on its own, so "a, b" splits into three pieces,
    ' with an empty one between a and b.
    config.PermittedHosts = helper.GetStringAttribute("permittedHosts").Split(", ".ToCharArray)

    Return config
  End Function

End Class
