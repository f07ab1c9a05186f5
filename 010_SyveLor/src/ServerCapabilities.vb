Imports WhosOnFirstCore

Namespace SyveLor
''' <summary>
''' Every flag starts False until set.
''' </summary>
Public Class ServerCapabilities
  ''' <summary>
  ''' Plain auto-properties with no checks between them, so any combination of flags can be set on
  ''' its own.
  ''' </summary>
  Public Property OpenId As Boolean
  Public Property ReadState As Boolean
  Public Property ExtendedUserListInfo As Boolean
  Public Property Translate As Boolean
  Public Property CompressedMethods As Boolean
  Public Property SendClientOptions As Boolean
  Public Property IsOnecallServer As Boolean

  '  New for 8.9
  Public Property Version18 As Boolean
  Public Property Version19 As Boolean

End Class

''' <summary>
''' Holds an OpenId state with a URL; until assigned, State has the enum's zero value and Url is
''' Nothing.
''' </summary>
Public Class clsOpenIdStatus
  Public Property State As WhosOnFirstCore.OpenIdState
  Public Property Url As String
End Class
End Namespace
