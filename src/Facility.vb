''' <summary>
''' Plain data holder for one facility record, using auto-implemented properties with no validation,
''' so strings start as Nothing and Id as zero.
''' </summary>
Public Class Facility

    Public Property Code As String
    Public Property Id() As Integer
    Public Property Name As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property City As String
    Public Property Country As String
    Public Property County As String
    Public Property State As String
    Public Property StatusFlag As String

End Class
