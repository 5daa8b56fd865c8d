''' <summary>
''' Stored values of the approval and posting columns of time and expense entries.
''' </summary>
Public NotInheritable Class tCONSTANTS

    ' ApprovalStatus: not submitted, submitted, approved, submitted again to another approver, rejected.
    Public Const ConstApprovalStatusNotSet As Integer = 0
    Public Const ConstApprovalStatusSubmitPending As Integer = 1
    Public Const ConstApprovalStatusApproved As Integer = 2
    Public Const ConstApprovalStatusResubmitPending As Integer = 3
    Public Const ConstApprovalStatusNotApproved As Integer = 4

    ' TEPosted / ELPosted.
    Public Const ConstPosted As Integer = -1
    Public Const ConstUnPosted As Integer = 0

End Class
