' The results of the text cleaners. Text members start empty, dates without a value.

Public Class CleanedUpParty
    ''' <summary>
    ''' Clean in DocumentTextCleaner sets none of these members. A party here is keyed by its
    ''' document number as text, while Domain.Party carries the numeric DocumentID that GetDocID
    ''' returns for a number, or 0 when no document has it.
    ''' </summary>
    Public Property DocNumber As String = String.Empty
    Public Property PartyName As String = String.Empty
    ''' <summary>
    ''' An Integer, like Domain.Party.PartyType, whose PartyTypes values are 0 for None, 1 for
    ''' Grantor and 2 for Grantee.
    ''' </summary>
    Public Property PartyType As Integer
    ''' <summary>
    ''' GetPartySort gives one past the highest SortOrder already stored for the same document and
    ''' party type, so the first party of a type gets 1.
    ''' </summary>
    Public Property SortOrder As Integer
End Class

''' <summary>
''' This class and the three below declare no members, so their instances carry no values.
''' </summary>
Public Class CleanedUpPartyAddress
End Class

Public Class CleanedUpReceipt
End Class

Public Class CleanedUpMarriagePartyParent
End Class

Public Class CleanedUpMarriageWitness
End Class

Public Class CleanedUpMarriageLicense
    Public Property LicenseNumber As String = String.Empty
    ''' <summary>
    ''' These three dates hold a Date or Nothing. Domain.MarriageLicense.ApplicationDate is typed
    ''' Object and also takes date text, while the other two stay Date?. Either way, Store writes
    ''' Nothing as NULL.
    ''' </summary>
    Public Property ApplicationDate As Date?
    Public Property MarriageDate As Date?
    Public Property RecordedDate As Date?
    ''' <summary>
    ''' Text, while Domain.MarriageLicense.IssuedBy is an Integer.
    ''' </summary>
    Public Property IssuedBy As String = String.Empty
    Public Property IssuedByTitle As String = String.Empty
    Public Property IssuedByCounty As String = String.Empty
    Public Property CeremonyType As String = String.Empty
    Public Property CeremonyCity As String = String.Empty
    Public Property AreApplicantsRelated As Boolean
    Public Property HowRelated As String = String.Empty
    Public Property MarriageLocation As String = String.Empty
    Public Property RecordedByTitle As String = String.Empty
    Public Property ResidenceStreet As String = String.Empty
    Public Property ResidenceCity As String = String.Empty
    ''' <summary>
    ''' Text, while Domain.MarriageLicense.ResidenceState is an Integer. GetStateID trims the text
    ''' and matches an abbreviation or a full name to the same id, and gives 0 when neither matches.
    ''' </summary>
    Public Property ResidenceState As String = String.Empty
    Public Property ResidenceZip As String = String.Empty
End Class

Public Class CleanedUpMarriageParty
    ''' <summary>
    ''' Several members are text where Domain.MarriageParty holds a number. Race sits against
    ''' RaceID, which GetRaceID looks up by name. State and POB sit against Integer members.
    ''' </summary>
    Public Property PartyType As Integer
    Public Property FirstName As String = String.Empty
    Public Property MiddleName As String = String.Empty
    Public Property LastName As String = String.Empty
    Public Property Suffix As String = String.Empty
    Public Property BirthName As String = String.Empty
    Public Property PrevLastName As String = String.Empty
    Public Property AltFirstName As String = String.Empty
    Public Property AltMiddleName As String = String.Empty
    Public Property AltLastName As String = String.Empty
    Public Property County As String = String.Empty
    Public Property Street As String = String.Empty
    Public Property City As String = String.Empty
    ' State and POB stay Nothing when no such field arrives; the routines then store 0.
    Public Property State As String
    Public Property POB As String
    Public Property Zip As String = String.Empty
    Public Property BirthPlace As String = String.Empty
    ''' <summary>
    ''' DOB and DateEnded stay Nothing until set, and the matching Date? members of
    ''' Domain.MarriageParty store NULL.
    ''' </summary>
    Public Property DOB As Date?
    Public Property Race As String = String.Empty
    Public Property SSN As String = String.Empty
    ''' <summary>
    ''' Matches Domain.MarriageParty.MarrigeCount, spelled that way there.
    ''' </summary>
    Public Property MarriageCount As Integer
    Public Property CourtType As Integer
    Public Property DateEnded As Date?
    Public Property ApproxEndDate As String = String.Empty
    Public Property PreviousEndReason As String = String.Empty
    Public Property PreviousMarriageLocation As String = String.Empty
    Public Property Education As Integer
    Public Property College As Integer
    Public Property HasFelonyConviction As Boolean
    Public Property FelonlyLocation As String = String.Empty
End Class

Public Class CleanedUpDocument
    ''' <summary>
    ''' Clean copies the DocNumber field unchanged and uses it as the document number of every
    ''' truncation entry Cut stores for this document.
    ''' </summary>
    Public Property DocNumber As String = String.Empty
    ''' <summary>
    ''' Nothing when the DocumentDate field is absent, is not a date, or is dated 1800 or earlier.
    ''' For example, "3/15/1800" gives Nothing and "3/15/1801" gives a date.
    ''' </summary>
    Public Property DocDate As Date?
    ' 1/1/1900 is the placeholder the routines use for a missing record date.
    Public Property RecordDateTime As Date = #1/1/1900#
    ''' <summary>
    ''' Stays 0 unless the Consideration field passes IsNumeric. "12.50" gives 12.5, and "n/a"
    ''' leaves 0.
    ''' </summary>
    Public Property Consideration As Decimal
    Public Property Notes As String = String.Empty
    ''' <summary>
    ''' Set only when the field passes IsNumeric. CInt rounds half to even, so "2.5" gives 2.
    ''' </summary>
    Public Property UserID As Integer
    ''' <summary>
    ''' After its field loop, Clean cuts ReturnTo, ReturnAdd1, ReturnAdd2 and ReturnCity to 50
    ''' characters and ReturnZip to 10, and logs each cut. A 12-character zip keeps its first 10.
    ''' </summary>
    Public Property ReturnTo As String = String.Empty
    Public Property ReturnAdd1 As String = String.Empty
    Public Property ReturnAdd2 As String = String.Empty
    Public Property ReturnCity As String = String.Empty
    Public Property ReturnState As String = String.Empty
    Public Property ReturnZip As String = String.Empty
End Class

Public Class CleanedUpLegal
    ''' <summary>
    ''' Domain.Legal holds a numeric SubdivisionID. GetSubIDByCode and GetSubID return it for a code
    ''' or a name, and 0 when none matches.
    ''' </summary>
    Public Property SubCode As String = String.Empty
    Public Property SubdivisionName As String = String.Empty
    Public Property Lot As String = String.Empty
    Public Property Block As String = String.Empty
    Public Property Sec As String = String.Empty
    Public Property Twp As String = String.Empty
    Public Property Rge As String = String.Empty
    Public Property Notes As String = String.Empty
End Class
