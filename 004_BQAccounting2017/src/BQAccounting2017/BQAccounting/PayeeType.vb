' Payee kinds stored as Short values: vendor 0, employee 1, client 2.
Namespace BQAccounting2017.BQAccounting
    Public Enum PayeeType As Short
        VENDOR = 0
        EMPLOYEE = 1
        CLIENT = 2
    End Enum

End Namespace
