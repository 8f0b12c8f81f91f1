Imports System.Net.Mail

''' <summary>
''' A mail message that also carries a send time, a read receipt and an attachment collection.
''' </summary>
Public Class TMailMessage
    Inherits MailMessage

#Region "Members"
    ''' <summary>
    ''' Free text with no format check; an unset send time stays an empty string, not Nothing.
    ''' </summary>
    Private _sendTime As String = String.Empty
    Private _receipt As Boolean
    Private _receiptReceiver As MailAddress
    ''' <summary>
    ''' A Microsoft.VisualBasic.Collection, indexed from 1, created empty for each message.
    ''' </summary>
    Private _collAttachments As New Collection
#End Region

#Region "Methods"

    ''' <summary>
    ''' Gets or sets the send time.
    ''' </summary>
    ''' <value>The send time.</value>
    Public Property SendTime() As String
        Get
            Return Me._sendTime
        End Get
        Set(ByVal value As String)
            Me._sendTime = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the attachments.
    ''' </summary>
    ''' <value>The attachments.</value>
    Public Property Attachments() As Collection
        Get
            ' This property hides MailMessage.Attachments, so a reference typed as MailMessage
            ' reaches the base AttachmentCollection instead of this one.
            Return _collAttachments
        End Get
        Set(ByVal value As Collection)
            ' Replaces the whole collection; Nothing is accepted.
            _collAttachments = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether this <see cref="TMailMessage"/> requests a receipt.
    ''' </summary>
    ''' <value><c>true</c> if receipt; otherwise, <c>false</c>.</value>
    Public Property Receipt() As Boolean
        Get
            Return Me._receipt
        End Get
        Set(ByVal value As Boolean)
            Me._receipt = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the receipt receiver.
    ''' </summary>
    ''' <value>The receipt receiver.</value>
    Public Property ReceiptReceiver() As MailAddress
        Get
            Return Me._receiptReceiver
        End Get
        Set(ByVal value As MailAddress)
            ' Stored independently of Receipt; either can be set without the other.
            Me._receiptReceiver = value
        End Set
    End Property
#End Region

#Region "Functions"

    ''' <summary>
    ''' Checks if the Email address is syntaxically correct.
    ''' This is a rather stripped down version of RFC822:
    '''     - tabs, quoted strings, etc., etc., are not supported.
    '''     - all spaces are assumed to be intentional and half the spec is not implemented.
    ''' </summary>
    ''' <param name="addr">Email address to check</param>
    ''' <returns>True if the address is syntaxically correct, False otherwise</returns>
    Public Shared Function CheckAddress(ByVal addr As String) As Boolean
        Const INVALID_CHARS As String = "!#$%^&*()=+{}[]|\;:'/?>,< "
        Const QUOTE_CHAR As String = """"
        ' Runtime errors do not leave the function; execution continues at the next statement.
        On Error Resume Next
        Dim Nuc As String
        Dim i As Integer
        ' Trimmed first so leading or trailing spaces are not rejected as the space in
        ' INVALID_CHARS.
        addr = addr.Trim()
        CheckAddress = (InStr(1, addr, QUOTE_CHAR) <= 0)
        If Not (CheckAddress) Then Exit Function
        CheckAddress = (InStr(1, addr, "..") <= 0)
        If Not (CheckAddress) Then Exit Function

        ' Scans whichever string is shorter; either way any listed character, including a space,
        ' rejects the address.
        If Len(addr) > Len(INVALID_CHARS) Then
            For i = 1 To Len(INVALID_CHARS)
                If InStr(addr, Mid$(INVALID_CHARS, i, 1)) > 0 Then CheckAddress = False : Exit Function
            Next
        Else
            For i = 1 To Len(addr)
                If InStr(INVALID_CHARS, Mid$(addr, i, 1)) > 0 Then CheckAddress = False : Exit Function
            Next
        End If
        ' Requires the "@" at position 2 or later, so the name part is not empty.
        If InStr(1, addr, "@") > 1 Then
            CheckAddress = (Len(Left$(addr, InStr(1, addr, "@") - 1)) > 0)
        Else
            CheckAddress = False
        End If
        If Not (CheckAddress) Then Exit Function

        'Strip out the name portion
        addr = Right$(addr, Len(addr) - InStr(1, addr, "@"))

        If InStr(1, addr, ".") < 1 Then
            CheckAddress = False
        Else
            ' A second "@" in the domain rejects the address.
            CheckAddress = (InStr(1, addr, "@") <= 0)
            If Not (CheckAddress) Then Exit Function
            ' Nuc is everything after the first dot of the domain; for "mail.example.com" it is
            ' "example.com".
            Nuc = Right$(addr, Len(addr) - InStr(1, addr, "."))
            'We've exited the routine if Nuc error checking failed;
            'Nuc is legal at this point if we squeak through the following test
            CheckAddress = ((Len(Nuc) > 0) And (InStr(1, addr, ".") < Len(addr)))
            If Not (CheckAddress) Then Exit Function
            'Now we've passed all the tests except for the requirement that there be one or
            'more host tier names before the Nuc; start checking for those.
            addr = Left$(addr, Len(addr) - Len(Nuc) - 1)
            Do While InStr(1, addr, ".") > 1
                If Len(addr) >= InStr(1, addr, ".") Then
                    addr = Left$(addr, Len(addr) - (InStr(1, addr, ".") - 1))
                Else
                    CheckAddress = False : Exit Function
                End If
            Loop
            ' The host left before the first dot must be non-empty; for "a@.com" it becomes "" and
            ' the check fails.
            CheckAddress = ((addr <> ".") And (Len(addr) <> 0))
        End If

    End Function
#End Region

End Class
