''' <summary>mdlAP's members that the check pages call.</summary>
Partial Public Module mdlAP

    ''' <summary>A bill credit's frequency; None (0) is what APTransaction takes as not void.</summary>
    Public Enum BillingFrequency As Short
        None
    End Enum

End Module
