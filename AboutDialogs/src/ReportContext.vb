Namespace ReportContext

    ''' <summary>
    ''' The months of the monthly usage reports: the month columns that the report engine found
    ''' (CommonFunctions2.MonthColumnNames, read here as MonthList and AvailableMonths) and the
    ''' range the user picked.
    ''' </summary>
    Public Module UsageMonths
        Public StartMonth As String = ""
        Public EndMonth As String = ""

        Public ReadOnly Property MonthList() As ArrayList
            Get
                Return SiteUsageReports.CommonFunctions2.MonthColumnNames
            End Get
        End Property

        Public ReadOnly Property AvailableMonths() As ArrayList
            Get
                Return SiteUsageReports.CommonFunctions2.MonthColumnNames
            End Get
        End Property
    End Module

End Namespace
