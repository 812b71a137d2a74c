' Stand-in for the maker's BackOfficeClass library, which can't be had here: StReports only creates this class.
Namespace BackOfficeClass.Configuration
    Public Class CCategory
    End Class
End Namespace
