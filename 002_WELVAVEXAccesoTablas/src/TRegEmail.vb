' Collects the parts of an outgoing email: subject, body, sender and alias, recipient, reply-to
' and format, an optional named byte array, and a System.Net.Mail MailMessage created on first
' read of Attachment. Initialize resets every value and swaps in a fresh MailMessage, so anything
' added to the earlier one is no longer reachable here.
Imports System.Net.Mail

Namespace WELVAVEX.AccesoTablas

	Public Class TRegEmail
		''' <summary>
		''' These string fields start as "" at declaration, so their getters return "" rather than
		''' Nothing even if Initialize is never called.
		''' </summary>
		Private _strSubject As String = ""
		Private _strBody As String = ""
		Private _strFrom As String = ""
		Private _strAliasFrom As String = ""
		Private _strTo As String = ""
		Private _strReplyTo As String = ""
		Private _EmailFormat As EmailFormat = EmailFormat.Html
		Private _Attachment As AttachmentCollection
		Private _objMailMessage As MailMessage
		Private _Content As Byte()
		Private _ContentName As String

		Property Subject As String
			Get
				Return _strSubject
			End Get
			Set(ByVal Value As String)
				_strSubject = Value
			End Set
		End Property
		Property Body As String
			Get
				Return _strBody
			End Get
			Set(ByVal Value As String)
				_strBody = Value
			End Set
		End Property
		Property From As String
			Get
				Return _strFrom
			End Get
			Set(ByVal Value As String)
				_strFrom = Value
			End Set
		End Property
		Property AliasFrom As String
			Get
				Return _strAliasFrom
			End Get
			Set(ByVal Value As String)
				_strAliasFrom = Value
			End Set
		End Property

		Property _To As String
			Get
				Return _strTo
			End Get
			Set(ByVal Value As String)
				_strTo = Value
			End Set
		End Property
		Property ReplyTo As String
			Get
				Return _strReplyTo
			End Get
			Set(ByVal Value As String)
				_strReplyTo = Value
			End Set
		End Property

		Property Format As EmailFormat
			Get
				Return _EmailFormat
			End Get
			Set(ByVal Value As EmailFormat)
				_EmailFormat = Value
			End Set
		End Property

		''' <summary>
		''' Returns the whole MailMessage, creating it on first read; later reads return the same
		''' instance, so whatever is added to its collections persists between reads.
		''' </summary>
		Public ReadOnly Property Attachment As MailMessage
			Get
				If IsNothing(_objMailMessage) Then
					_objMailMessage = New MailMessage
				End If

				Return _objMailMessage
			End Get
		End Property

		''' <summary>
		''' Content and ContentName have no initialiser and stay Nothing until set; Initialize sets
		''' ContentName to "" but Content back to Nothing.
		''' </summary>
		Public Property Content As Byte()
			Get
				Return _Content
			End Get
			Set(value As Byte())
				_Content = value
			End Set
		End Property

		Public Property ContentName As String
			Get
				Return _ContentName
			End Get
			Set(value As String)
				_ContentName = value
			End Set
		End Property

		Public Sub Initialize()
			_objMailMessage = New MailMessage
			_strSubject = ""
			_strBody = ""
			_strFrom = ""
			_strAliasFrom = ""
			_strTo = ""
			_strReplyTo = ""
			_EmailFormat = EmailFormat.Html
			_Content = Nothing
			_ContentName = ""
		End Sub

	End Class
End Namespace
