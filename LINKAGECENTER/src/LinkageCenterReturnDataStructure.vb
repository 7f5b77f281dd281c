''' <summary>
''' Several classes hold record data as public auto-implemented properties with no methods,
''' validation or conversion logic. Every property is a String except allName, so numbers, dates and
''' codes keep whatever text form they were given, and callers must parse them themselves.
''' LinkageCenterFoundationData is the only class that refers to another, holding its entries as a
''' list of FoundationItem. LinkageCenterReturnDataStructure itself declares no members.
''' </summary>
Public Class LinkageCenterReturnDataStructure

End Class


''' <summary>
''' Each person record is a flat property bag, and no property is required or checked, so any field
''' may remain Nothing.
''' </summary>
Public Class LinkageCenterPersonalInfotmationData


    ''' <summary>
    ''' Age is kept as text rather than computed from dateOfBirth, so the two can disagree if set
    ''' separately.
    ''' </summary>
    Public Property age As String
    Public Property dateOfBirth As String
    Public Property dateOfMoveIn As String
    Public Property fatherName As String
    Public Property fatherNationalityCode As String
    Public Property fatherNationalityDesc As String
    Public Property fatherPersonalID As String
    Public Property firstName As String
    Public Property fullnameAndRank As String
    Public Property genderCode As String
    Public Property genderDesc As String
    Public Property lastName As String
    Public Property middleName As String
    Public Property motherName As String
    Public Property motherNationalityCode As String
    Public Property motherNationalityDesc As String
    Public Property motherPersonalID As String
    Public Property nationalityCode As String
    Public Property nationalityDesc As String
    Public Property ownerStatusDesc As String
    Public Property statusOfPersonCode As String
    Public Property statusOfPersonDesc As String
    Public Property titleCode As String
    Public Property titleDesc As String
    Public Property titleName As String
    Public Property titleSex As String
    Public Property value As String
    Public Property englishFirstName As String
    Public Property englishMiddleName As String
    Public Property englishLastName As String
    Public Property englishTitleDesc As String
    Public Property pid As String
    ''' <summary>
    ''' The record number and total count are strings, so compare them numerically only after
    ''' parsing.
    ''' </summary>
    Public Property recordNumber As String
    Public Property totalRecord As String
End Class


''' <summary>
''' Each field generally comes as a code with a matching Desc text, and nothing here keeps the two
''' in step.
''' </summary>
Public Class LinkageCenterHouseInfotmationData

    Public Property alleyCode As String
    Public Property alleyDesc As String
    Public Property alleyWayCode As String
    Public Property alleyWayDesc As String
    Public Property districtCode As String
    Public Property districtDesc As String
    Public Property houseID As String
    Public Property houseNo As String
    Public Property houseType As String
    Public Property houseTypeDesc As String
    Public Property provinceCode As String
    Public Property provinceDesc As String
    Public Property rcodeCode As String
    Public Property rcodeDesc As String
    Public Property roadCode As String
    Public Property roadDesc As String
    Public Property subdistrictCode As String
    Public Property subdistrictDesc As String
    Public Property villageNo As String
End Class


Public Class LinkageCenterFoundationData

    ''' <summary>
    ''' The list is not created by the class, so it is Nothing until assigned, and callers must
    ''' check before iterating.
    ''' </summary>
    Public Property allName As List(Of FoundationItem)
    Public Property processTimestamp As String
    Public Property remark As String
    ''' <summary>
    ''' Total is independent text and is not tied to the number of entries in allName.
    ''' </summary>
    Public Property total As String
End Class

Public Class FoundationItem

    Public Property amphorDesc As String
    Public Property associationName As String
    Public Property associationPosition As String
    Public Property associationType As String
    Public Property districtDesc As String
    Public Property docDate As String
    Public Property docID As String
    Public Property docPlaceDesc As String
    Public Property hid As String
    Public Property hidRcodeDesc As String
    Public Property hno As String
    Public Property provinceDesc As String
    Public Property soi As String
    Public Property thanon As String
    Public Property trok As String
End Class
