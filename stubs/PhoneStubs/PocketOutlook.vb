' Stand-in for Microsoft.WindowsMobile.PocketOutlook, the phone's contact store and messaging.
' Only the members that O3Touch calls; the data lives in the phone folder (PhoneStandIn.PhoneFolder).

Namespace Microsoft.WindowsMobile.PocketOutlook

    Public Class OutlookSession
        Implements IDisposable

        Private ReadOnly _contacts As New ContactFolder()
        Private ReadOnly _accounts As New EmailAccountCollection()

        Public ReadOnly Property Contacts() As ContactFolder
            Get
                Return _contacts
            End Get
        End Property

        Public ReadOnly Property EmailAccounts() As EmailAccountCollection
            Get
                Return _accounts
            End Get
        End Property

        ''' <summary>
        ''' This is empty here and holds nothing open, whereas the real session releases its
        ''' connection to the phone's store.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ContactFolder
        Private ReadOnly _items As New ContactCollection()

        Public ReadOnly Property Items() As ContactCollection
            Get
                Return _items
            End Get
        End Property
    End Class

    ''' <summary>The contact store, contacts.xml: one Contact element a contact, its fields as attributes.</summary>
    Public Class ContactCollection
        Implements IEnumerable(Of Contact)

        Private ReadOnly _list As New List(Of Contact)

        Friend Shared ReadOnly Fields() As String = {"FirstName", "MiddleName", "LastName", "HomeTelephoneNumber", "BusinessTelephoneNumber", "MobileTelephoneNumber", "Email1Address", "CompanyName", "CompanyTelephoneNumber", "Body"}

        ''' <summary>
        ''' The store is read once, when the collection is made. Later Update or Delete calls change
        ''' contacts.xml but not this list, unlike the real folder's live collection.
        ''' </summary>
        Public Sub New()
            Dim doc As XmlDocument = Load()
            For Each node As XmlElement In doc.DocumentElement.ChildNodes
                Dim c As New Contact()
                c.ItemId = CInt(node.GetAttribute("ItemId"))
                For Each field As String In Fields
                    c.Values(field) = node.GetAttribute(field)
                Next
                _list.Add(c)
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Contact
            Get
                Return _list(index)
            End Get
        End Property

        ''' <summary>Stores a new contact under the next free numeric ItemId.</summary>
        Public Sub Add(ByVal newContact As Contact)
            Dim doc As XmlDocument = Load()
            Dim maxId As Integer = 0
            For Each node As XmlElement In doc.DocumentElement.ChildNodes
                maxId = Math.Max(maxId, CInt(node.GetAttribute("ItemId")))
            Next
            newContact.ItemId = maxId + 1
            newContact.Update()
            _list.Add(newContact)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Contact) Implements IEnumerable(Of Contact).GetEnumerator
            Return _list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

        Friend Shared Function Load() As XmlDocument
            Dim doc As New XmlDocument()
            Dim storePath As String = PhoneFolder.FilePath("contacts.xml")
            If File.Exists(storePath) Then doc.Load(storePath) Else doc.LoadXml("<Contacts/>")
            Return doc
        End Function

        ''' <summary>The contact whose mobile, work or home number ends like the given one, or Nothing.</summary>
        Friend Shared Function FindByNumber(ByVal number As String) As Contact
            Dim digits As String = Contact.Digits(number)
            If digits.Length = 0 Then Return Nothing
            For Each c As Contact In New ContactCollection()
                For Each phoneNumber As String In New String() {c.MobileTelephoneNumber, c.BusinessTelephoneNumber, c.HomeTelephoneNumber}
                    Dim stored As String = Contact.Digits(phoneNumber)
                    If stored.Length > 0 AndAlso (stored.EndsWith(digits) OrElse digits.EndsWith(stored)) Then Return c
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Class Contact
        Friend ReadOnly Values As New Dictionary(Of String, String)

        Public Sub New()
            For Each field As String In ContactCollection.Fields
                Values(field) = String.Empty
            Next
        End Sub

        ''' <summary>
        ''' ItemId is an Integer here. In PocketOutlook it is an ItemId object.
        ''' </summary>
        Public Property ItemId() As Integer

        Public Property FirstName() As String
            Get
                Return Values("FirstName")
            End Get
            Set(ByVal value As String)
                Values("FirstName") = value
            End Set
        End Property
        Public Property MiddleName() As String
            Get
                Return Values("MiddleName")
            End Get
            Set(ByVal value As String)
                Values("MiddleName") = value
            End Set
        End Property
        Public Property LastName() As String
            Get
                Return Values("LastName")
            End Get
            Set(ByVal value As String)
                Values("LastName") = value
            End Set
        End Property
        Public Property HomeTelephoneNumber() As String
            Get
                Return Values("HomeTelephoneNumber")
            End Get
            Set(ByVal value As String)
                Values("HomeTelephoneNumber") = value
            End Set
        End Property
        Public Property BusinessTelephoneNumber() As String
            Get
                Return Values("BusinessTelephoneNumber")
            End Get
            Set(ByVal value As String)
                Values("BusinessTelephoneNumber") = value
            End Set
        End Property
        Public Property MobileTelephoneNumber() As String
            Get
                Return Values("MobileTelephoneNumber")
            End Get
            Set(ByVal value As String)
                Values("MobileTelephoneNumber") = value
            End Set
        End Property
        Public Property Email1Address() As String
            Get
                Return Values("Email1Address")
            End Get
            Set(ByVal value As String)
                Values("Email1Address") = value
            End Set
        End Property
        ''' <summary>
        ''' This is read-only here, while the real Contact lets CompanyName be set.
        ''' </summary>
        Public ReadOnly Property CompanyName() As String
            Get
                Return Values("CompanyName")
            End Get
        End Property
        Public ReadOnly Property CompanyTelephoneNumber() As String
            Get
                Return Values("CompanyTelephoneNumber")
            End Get
        End Property
        Public Property Body() As String
            Get
                Return Values("Body")
            End Get
            Set(ByVal value As String)
                Values("Body") = value
            End Set
        End Property

        ''' <summary>"Last, First" as the phone files a contact; one part alone, or the company, when the other is missing.</summary>
        Public ReadOnly Property FileAs() As String
            Get
                If LastName <> String.Empty AndAlso FirstName <> String.Empty Then Return LastName & ", " & FirstName
                If LastName & FirstName <> String.Empty Then Return LastName & FirstName
                Return CompanyName
            End Get
        End Property

        ''' <summary>Writes this contact into the store, replacing the element with its ItemId.</summary>
        Public Sub Update()
            Dim doc As XmlDocument = ContactCollection.Load()
            Dim node As XmlElement = Find(doc)
            If node Is Nothing Then
                node = doc.CreateElement("Contact")
                doc.DocumentElement.AppendChild(node)
            End If
            node.SetAttribute("ItemId", CStr(ItemId))
            For Each field As String In ContactCollection.Fields
                node.SetAttribute(field, Values(field))
            Next
            doc.Save(PhoneFolder.FilePath("contacts.xml"))
        End Sub

        ''' <summary>
        ''' Only the file changes here. The contact stays in any ContactCollection that has already
        ''' been loaded.
        ''' </summary>
        Public Sub Delete()
            Dim doc As XmlDocument = ContactCollection.Load()
            Dim node As XmlElement = Find(doc)
            If node Is Nothing Then Throw New PocketOutlookException("No contact " & ItemId)
            doc.DocumentElement.RemoveChild(node)
            doc.Save(PhoneFolder.FilePath("contacts.xml"))
        End Sub

        ''' <summary>The phone's contact screen: the contact's fields in a plain window.</summary>
        Public Sub ShowDialog()
            Using f As New Form()
                f.Text = FileAs
                f.ClientSize = New System.Drawing.Size(240, 294)
                Dim box As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
                For Each field As String In ContactCollection.Fields
                    If Values(field) <> String.Empty Then box.AppendText(field & ": " & Values(field) & Environment.NewLine)
                Next
                f.Controls.Add(box)
                f.ShowDialog()
            End Using
        End Sub

        Private Function Find(ByVal doc As XmlDocument) As XmlElement
            For Each node As XmlElement In doc.DocumentElement.ChildNodes
                If node.GetAttribute("ItemId") = CStr(ItemId) Then Return node
            Next
            Return Nothing
        End Function

        Friend Shared Function Digits(ByVal number As String) As String
            Dim result As New Text.StringBuilder()
            For Each ch As Char In If(number, String.Empty)
                If Char.IsDigit(ch) Then result.Append(ch)
            Next
            Return result.ToString()
        End Function
    End Class

    Public Class EmailAccount
        Private ReadOnly _name As String

        Friend Sub New(ByVal name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
    End Class

    ''' <summary>accounts.txt: one account name a line.</summary>
    Public Class EmailAccountCollection
        Private ReadOnly _list As New List(Of EmailAccount)

        Friend Sub New()
            Dim accountsPath As String = PhoneFolder.FilePath("accounts.txt")
            If Not File.Exists(accountsPath) Then Return
            For Each line As String In File.ReadAllLines(accountsPath)
                If line.Trim() <> String.Empty Then _list.Add(New EmailAccount(line.Trim()))
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As EmailAccount
            Get
                Return _list(index)
            End Get
        End Property
    End Class

    Public Class Recipient
        Implements IDisposable

        Private ReadOnly _name As String
        Private ReadOnly _address As String

        Public Sub New(ByVal name As String, ByVal address As String)
            _name = name
            _address = address
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Address() As String
            Get
                Return _address
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class RecipientCollection
        Inherits List(Of Recipient)

        Friend Function Describe() As String
            Dim names As New List(Of String)
            For Each r As Recipient In Me
                names.Add(r.Name & " <" & r.Address & ">")
            Next
            Return String.Join(", ", names.ToArray())
        End Function
    End Class

    Public MustInherit Class Message
        Private ReadOnly _to As New RecipientCollection()

        Public ReadOnly Property [To]() As RecipientCollection
            Get
                Return _to
            End Get
        End Property
    End Class

    Public Class SmsMessage
        Inherits Message

        Public Property Body() As String = String.Empty
        Public Property From() As Recipient

        ''' <summary>Sends to every recipient; a message with no recipient, or one whose address holds no phone number, is refused.</summary>
        Public Sub Send()
            If [To].Count = 0 Then Throw New InvalidSmsRecipientException("No recipient")
            For Each r As Recipient In [To]
                Dim address As String = If(r.Address, String.Empty)
                If address.Contains("<") AndAlso address.Contains(">") Then address = address.Substring(address.IndexOf("<") + 1).Split(">"c)(0)
                If Contact.Digits(address).Length = 0 OrElse address.Trim("+-() 0123456789".ToCharArray()) <> String.Empty Then
                    Throw New InvalidSmsRecipientException("Recipient is invalid: " & r.Address)
                End If
            Next
            ' Nothing goes to the network. The message is only appended to sent.txt with a
            ' timestamp, so a ServiceCenterException never arises here.
            PhoneFolder.Append("sent.txt", "SMS to " & [To].Describe() & ": " & Body)
        End Sub
    End Class

    Public Class EmailMessage
        Inherits Message

        Public Property BodyText() As String = String.Empty
        Public Property Subject() As String = String.Empty

        ''' <summary>
        ''' This takes the account name as a string, where the real EmailMessage.Send takes an
        ''' EmailAccount. Nothing is sent; the message is only logged.
        ''' </summary>
        Public Sub Send(ByVal accountName As String)
            PhoneFolder.Append("sent.txt", "E-mail from " & accountName & " to " & [To].Describe() & " (" & Subject & "): " & BodyText)
        End Sub
    End Class

    ''' <summary>The phone's compose screens: each form asked for is recorded in sent.txt.</summary>
    Public NotInheritable Class MessagingApplication
        Private Sub New()
        End Sub

        ''' <summary>
        ''' No compose screen opens, unlike on the phone. The request is written to sent.txt and the
        ''' call returns at once.
        ''' </summary>
        Public Shared Sub DisplayComposeForm(ByVal message As SmsMessage)
            PhoneFolder.Append("sent.txt", "Compose SMS to " & message.To.Describe() & ": " & message.Body)
        End Sub

        Public Shared Sub DisplayComposeForm(ByVal message As EmailMessage)
            PhoneFolder.Append("sent.txt", "Compose e-mail to " & message.To.Describe() & " (" & message.Subject & "): " & message.BodyText)
        End Sub

        Public Shared Sub DisplayComposeForm(ByVal accountName As String, ByVal toAddress As String)
            PhoneFolder.Append("sent.txt", "Compose e-mail from " & accountName & " to " & toAddress)
        End Sub
    End Class

    Public Class PocketOutlookException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SmsException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class InvalidSmsRecipientException
        Inherits SmsException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ServiceCenterException
        Inherits SmsException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
