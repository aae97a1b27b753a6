''' <summary>
''' One contact of the phone's store as the program keeps it in Contacts. The string parts are
''' never Nothing. Contacts.Sort orders by FullName, the order ContactListAdd inserts into.
''' </summary>
Friend Structure StructureContact
    Implements IComparable(Of StructureContact)

    Friend Id As Integer
    Private _firstName, _middleName, _lastName, _home, _work, _mobile, _email, _companyName As String

    Friend Property FirstName() As String
        Get
            Return If(_firstName, String.Empty)
        End Get
        Set(ByVal value As String)
            _firstName = value
        End Set
    End Property

    Friend Property MiddleName() As String
        Get
            Return If(_middleName, String.Empty)
        End Get
        Set(ByVal value As String)
            _middleName = value
        End Set
    End Property

    Friend Property LastName() As String
        Get
            Return If(_lastName, String.Empty)
        End Get
        Set(ByVal value As String)
            _lastName = value
        End Set
    End Property

    Friend Property Home() As String
        Get
            Return If(_home, String.Empty)
        End Get
        Set(ByVal value As String)
            _home = value
        End Set
    End Property

    Friend Property Work() As String
        Get
            Return If(_work, String.Empty)
        End Get
        Set(ByVal value As String)
            _work = value
        End Set
    End Property

    Friend Property Mobile() As String
        Get
            Return If(_mobile, String.Empty)
        End Get
        Set(ByVal value As String)
            _mobile = value
        End Set
    End Property

    Friend Property Email() As String
        Get
            Return If(_email, String.Empty)
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    Friend Property CompanyName() As String
        Get
            Return If(_companyName, String.Empty)
        End Get
        Set(ByVal value As String)
            _companyName = value
        End Set
    End Property

    ''' <summary>
    ''' First, middle and last name joined by single spaces, or "Contact with no name" when all
    ''' three are empty.
    ''' </summary>
    Friend ReadOnly Property FullName() As String
        Get
            Dim joined As String = Trim((FirstName & " " & MiddleName & " " & LastName).Replace("  ", " "))
            If joined = String.Empty Then Return "Contact with no name"
            Return joined
        End Get
    End Property

    ''' <summary>
    ''' Splits a typed name: one word is the first name, two are first and last, more put the
    ''' words between the first and the last into the middle name. An empty name gives False and
    ''' changes nothing.
    ''' </summary>
    Friend Function NewName(ByVal text As String) As Boolean
        Dim words() As String = Split(Trim(If(text, String.Empty)).Replace("  ", " "), " ")
        If words(0) = String.Empty Then Return False
        FirstName = words(0)
        MiddleName = String.Empty
        LastName = String.Empty
        If words.Length > 1 Then LastName = words(words.Length - 1)
        If words.Length > 2 Then MiddleName = String.Join(" ", words, 1, words.Length - 2)
        Return True
    End Function

    Friend Function CompareTo(ByVal other As StructureContact) As Integer Implements IComparable(Of StructureContact).CompareTo
        Return String.Compare(FullName, other.FullName, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Structure
