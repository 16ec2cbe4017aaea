Namespace Polst.Model

    ''' <summary>
    ''' Plain data classes passed between the providers and their callers. User adds a role to
    ''' AspnetUser's ID and name. CallForm mirrors one callform row as CallFormProvider reads and
    ''' writes it. ParticipantSearchResults carries the scored SearchResult rows that
    ''' SearchParticipants returns, together with the ID of the search history row. SearchItem holds
    ''' the same fifteen criteria that SearchParticipants takes as separate parameters.
    ''' </summary>
    Public Class AspnetUser
        Public Property UserID As Guid
        Public Property UserName As String
    End Class

    ''' <summary>A signed-in user of the call centre; Role is "admin" or "user".</summary>
    Public Class User
        Inherits AspnetUser
        Public Property Role As String
    End Class

    ''' <summary>
    ''' One phone call. Ids not chosen yet are -1, the value of the blank list items; MRHConsult
    ''' holds the radio list's value and stays blank when unanswered.
    ''' </summary>
    Public Class CallForm
        Public Property CallFormID As Integer
        Public Property SearchStartedAt As Date
        ''' <summary>
        ''' Nothing while the search runs; CancelCallForm sets it only if it is still empty.
        ''' </summary>
        Public Property SearchEndedAt As Date?
        Public Property CallTakenBy As AspnetUser
        Public Property CallRecordedBy As AspnetUser
        Public Property CallTakenAt As Integer = -1
        Public Property CallReasonID As Integer = -1
        Public Property MedicUnitID As Integer = -1
        Public Property HospitalID As Integer = -1
        Public Property NFReasonID As Integer = -1
        Public Property MRHConsult As String = ""
        ''' <summary>
        ''' Saved as 1 or 0; GetCallForms reports "Registrant Found" for 1 before any other result.
        ''' </summary>
        Public Property ParticipantFound As Boolean
        Public Property AdditionalNotes As String
        Public Property SearchHistoryID As Integer = -1
    End Class

    Public Class SearchItem
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property RegistryID As String
        Public Property BirthMonth As String
        Public Property BirthDay As String
        Public Property BirthYear As String
        Public Property ApproxAge As String
        Public Property SSN As String
        Public Property GenderID As String
        Public Property Address As String
        Public Property City As String
        Public Property County As String
        Public Property State As String
        Public Property Zip As String
    End Class

    Public Class SearchResult
        Public Property ParticipantId As Integer
        Public Property Score As Integer
        Public Property RegistryID As String
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        ''' <summary>
        ''' Nothing when the participant's row has no DOB.
        ''' </summary>
        Public Property DOB As Date?
        Public Property City As String
        Public Property State As String
    End Class

    Public Class ParticipantSearchResults
        ''' <summary>
        ''' Each instance starts with its own empty list, so results can be added without setup.
        ''' </summary>
        Public Property Results As New List(Of SearchResult)
        Public Property SearchHistoryId As Integer
    End Class

End Namespace
