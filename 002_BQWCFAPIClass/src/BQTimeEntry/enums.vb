Namespace BQTimeEntry
    Public Enum DataBaseType
        MSAccess
        SQL
        MSDE
        Oracle
    End Enum

    Public Enum CompTimeFrequency
        Daily
        Weekly
        BiWeekly
        SemiMonthly
        Monthly
        Yearly
    End Enum
End Namespace
