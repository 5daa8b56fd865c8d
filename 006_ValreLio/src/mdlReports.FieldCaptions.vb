Imports System.Web
Imports System.math
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.ViewerObjectModel
Imports CrystalDecisions.CrystalReports.Engine
Partial Public Module mdlReports
    ''' <summary>
    ''' Maps a Crystal field code such as "{Employee.EmpDateHired}" to the caption shown in the
    ''' report's filter list. Captions are built from labels each customer sets, which this function
    ''' reads from session state. Those reads need a live request with session state. Outside one,
    ''' HttpContext.Current or its Session is Nothing and the first session read throws. Cases that
    ''' return a fixed literal never touch the session. pFieldType is only ever assigned "Boolean"
    ''' or "Integer" and is never reset here. A code that sets no type leaves whatever value the
    ''' caller passed in. A caller that reuses one variable across several calls must clear it
    ''' before each call.
    ''' </summary>
    Function gf_GetReportFieldEasyName(ByVal pName As String, Optional ByRef pFieldType As String = "") As String
        ' A String function with no assignment would return Nothing. Starting from "" means an
        ' unrecognised code yields an empty caption that callers can test with = "".
        gf_GetReportFieldEasyName = ""
        ' Matching is on the whole string, braces and dot included. A code with different spacing
        ' or without braces hits no Case and returns "". When two Case lines hold the same string,
        ' only the first one is ever taken. Adding a new code means checking that it is not
        ' already listed further up.
        Select Case pName
            ' Session values come back as Object. & turns a missing key (Nothing) into "", so an
            ' unset label yields a caption with a leading space rather than an error. For example,
            ' Session("gs_Employee_CusLabels_0") = "Staff" gives "Staff Date Hired", and an unset
            ' key gives " Date Hired".
            Case "{Employee.EmpDateHired}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Date Hired"
            Case "{ExpenseLog.ELDate}"
                ' ExpenseLog captions start with the ELCustomLabel value. With Expense stored
                ' there, the result is Expense Date.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Date"
            Case "{Payment.PayDate}"
                ' A fixed caption, so this code returns Payment Date even when no request or
                ' session exists.
                gf_GetReportFieldEasyName = "Payment Date"
            Case "{Project.ProjectStartDate}"
                ' Uses the same project label key as the other Project codes. Renaming that label
                ' to Job turns this into Job Start Date.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Start Date"
            Case "{TimeEntry.TEDate}"
                ' TimeEntry captions take their prefix from TECustomLabel, so Time gives Time
                ' Date.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Date"
            Case "{TransactionTable.TransactionDate}"
                gf_GetReportFieldEasyName = "Transaction Date"
            Case "{TransactionTable.InvoiceDate}"
                ' TransactionTable dates carry fixed captions, so Invoice Date does not change
                ' with any customer label.
                gf_GetReportFieldEasyName = "Invoice Date"
            Case "{TimeExpense.TEDate}"
                ' Most TimeExpense codes in this function have fixed captions. Only the ProjectID
                ' and EmployeeID ones read a label from session.
                gf_GetReportFieldEasyName = "Time Expense Date"
            Case "{BudgetAccount.Name}"
                ' Here the custom label sits between two literals. With
                ' Session("Budget_CustomLabel") = "Budget" the result is "Financial Budget Name".
                ' An unset label gives "Financial  Name", with two spaces.
                gf_GetReportFieldEasyName = "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " Name"
            Case "{BudgetAccount.StartDate}"
                ' StartDate and EndDate are written without a space here, unlike Start Date on the
                ' Project code above. A Budget label gives Financial Budget StartDate.
                gf_GetReportFieldEasyName = "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " StartDate"
            Case "{BudgetAccount.EndDate}"
                ' With a Budget label the caption is Financial Budget EndDate.
                gf_GetReportFieldEasyName = "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " EndDate"

            Case "{AccountList.TaxLine}"
                gf_GetReportFieldEasyName = "Tax Line"
            Case "{Activity.ActivityID}"
                ' All Activity codes share Activity_CustomLabel. With Task stored there, the
                ' caption is Task ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Activity_CustomLabel") & " ID"
            Case "{Activity.ActivityBillable}"
                ' The type and the caption are two independent assignments, so their order inside
                ' a Case does not matter. Some Cases below set the type after the caption.
                pFieldType = "Boolean"
                ' If the caller leaves out the optional ByRef argument, VB passes a temporary
                ' copy. This Boolean marking is then lost and only the caption comes back.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Activity_CustomLabel") & " Billable"
            Case "{ActivityGroup.AGID}"
                ' The Group suffix is shared by the Client, Employee, Project and Expense group
                ' codes, each prefixed by its own entity label.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Activity_CustomLabel") & " Group"
            Case "{Budget.BudgetID}"
                ' Uses the Budget label alone, without the Financial prefix the BudgetAccount
                ' codes add. Budget gives Budget ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Budget_CustomLabel") & " ID"
            Case "{Client.ClientID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " ID"
            Case "{Client.ClientZip}"
                ' Client captions read Client_CustomLabel. Customer gives Customer Zip Code.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " Zip Code"
            Case "{ClientGroup.CGID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " Group"
            Case "{Employee.EmployeeID}"
                ' Every Employee code except IsSub is prefixed by gs_Employee_CusLabels_0. Staff
                ' gives Staff ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{Employee.EmpDepartment}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Department"
            Case "{Employee.EmpTitle}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Title"
            Case "{EmployeeGroup.EGID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Group"
            Case "{Expense.ExpID}"
                ' The Expense and ExpenseGroup codes read EC_CustomLabel, a separate key from the
                ' ELCustomLabel used by most ExpenseLog codes. The two prefixes can therefore
                ' differ, for example Item ID next to Expense Date.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " ID"
            Case "{ExpenseGroup.XGID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " Group"
            Case "{ExpenseLog.ELBillable}"
                pFieldType = "Boolean"
                ' Marked Boolean. ELBilled below sets no type and leaves pFieldType as the caller
                ' passed it.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Billable"
            Case "{ExpenseLog.ELBilled}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Billed"
            Case "{ExpenseLog.EmployeeID}"
                ' Two custom labels are joined with a literal space. With "Expense" and "Staff"
                ' the result is "Expense Staff ID". Each label that is unset leaves its
                ' neighbouring space in place.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{ExpenseLog.ExpID}"
                ' Two labels are joined, so Expense and Item give Expense Item ID. With both
                ' unset, the result is two spaces followed by ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("EC_CustomLabel") & " ID"
            Case "{ExpenseLog.ELFlag1}"
                pFieldType = "Boolean"
                ' The second part is entirely customer text for the flag. If
                ' Session("ELCustomLabelFlag1") is unset and the expense label is "Expense", the
                ' caption is "Expense " with a trailing space.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("ELCustomLabelFlag1")
            Case "{ExpenseLog.ELFlag2}"
                pFieldType = "Boolean"
                ' Flag 2 follows the flag 1 pattern and reads ELCustomLabelFlag2 for the second
                ' word.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("ELCustomLabelFlag2")
            Case "{ExpenseLog.ELFlag3}"
                pFieldType = "Boolean"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("ELCustomLabelFlag3")
            Case "{ExpenseLog.ELPosted}"
                pFieldType = "Boolean"
                ' The Posted field is captioned Approved, so Expense gives Expense Approved.
                ' TEPosted uses the same wording.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Approved"
            Case "{ExpenseLog.ProjectID}"
                ' Expense and Job give Expense Job ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{FeeSchedule.FSID}"
                gf_GetReportFieldEasyName = "Fee Schedule ID"
            Case "{Payment.PayID}"
                ' This is the first code reporting "Integer" rather than "Boolean". Callers that
                ' compare pFieldType must handle both strings, plus whatever they passed in.
                pFieldType = "Integer"
                gf_GetReportFieldEasyName = "Payment ID"
            Case "{Payment.ClientID}"
                ' The Payment prefix is a literal and only the client part is customer text.
                ' Customer gives Payment Customer ID.
                gf_GetReportFieldEasyName = "Payment " & HttpContext.Current.Session("Client_CustomLabel") & " ID"
            Case "{Payment.PayRetainer}"
                pFieldType = "Boolean"
                ' Marked Boolean with a fixed caption, so it needs no session.
                gf_GetReportFieldEasyName = "Payment Retainer"
            Case "{Project.ProjectID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{Project.BudgetID}"
                ' The project label comes first, then the budget label. Job and Budget give Job
                ' Budget ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("Budget_CustomLabel") & " ID"
            Case "{Project.ClientID}"
                ' Job and Customer give Job Customer ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("Client_CustomLabel") & " ID"
            Case "{Project.ProjectConType}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Contract Type"
            Case "{Project.FSID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Fee Schedule"
            Case "{Project.EmployeeID}"
                ' A Project's EmployeeID is captioned Manager, not with the employee label. Job
                ' gives Job Manager.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Manager"
            Case "{Project.ProjectStatus}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Status"
            Case "{ProjectGroup.PGID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Group"
            Case "{TimeEntry.ActivityID}"
                ' The time label comes first, then the activity label. Time and Task give Time
                ' Task ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("Activity_CustomLabel") & " ID"
            Case "{TimeEntry.TEBill}"
                pFieldType = "Boolean"
                ' Marked Boolean. The suffix here is Bill, while the TimeExpense version of this
                ' field says Billable.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Bill"
            Case "{TimeEntry.TEBillStatus}"
                ' Sets no type, so pFieldType keeps the value passed in.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Bill Status"
            Case "{TimeEntry.EmployeeID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{TimeEntry.TEXtraWork}"
                pFieldType = "Boolean"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Extra Work"
            Case "{TimeEntry.TEPosted}"
                pFieldType = "Boolean"
                ' Marked Boolean and captioned Approved, giving Time Approved for a Time label.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Approved"
            Case "{TimeEntry.TEFlag1}"
                pFieldType = "Boolean"
                ' Time flags 1 to 3 read TECustomLabelFlag1 to TECustomLabelFlag3 for the second
                ' word. Time and Urgent give Time Urgent.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("TECustomLabelFlag1")
            Case "{TimeEntry.TEFlag2}"
                pFieldType = "Boolean"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("TECustomLabelFlag2")
            Case "{TimeEntry.TEFlag3}"
                pFieldType = "Boolean"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("TECustomLabelFlag3")
            Case "{TimeEntry.TEOT}"
                pFieldType = "Boolean"
                ' OT is kept as literal text, while the TimeExpense version spells out Overtime.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " OT"
            Case "{TimeEntry.ProjectID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{TimeEntry.TEPosted}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Approved"
            Case "{TransactionTable.TransactionInvNum}"
                ' A fixed caption. RetainerHistory.TransactionInvNum has its own caption, Retainer
                ' Invoice Number.
                gf_GetReportFieldEasyName = "Invoice Number"
            Case "{TransactionTable.PayID}"
                pFieldType = "Integer"
                ' One of the two codes marked Integer, the other being Payment.PayID. The
                ' Transaction prefix keeps its caption apart from Payment ID.
                gf_GetReportFieldEasyName = "Transaction Pay ID"
            Case "{TransactionTable.ProjectID}"
                ' The Transaction prefix is literal, so Job gives Transaction Job ID.
                gf_GetReportFieldEasyName = "Transaction " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{Project.ParentProjectID}"
                ' The parent is named with the same project label as the child. Job gives Parent
                ' Job ID.
                gf_GetReportFieldEasyName = "Parent " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{TimeExpense.ProjectID}"
                gf_GetReportFieldEasyName = "Time Expense " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{TimeExpense.EmployeeID}"
                ' One of the two TimeExpense codes that read a label. Staff gives Time Expense
                ' Staff ID.
                gf_GetReportFieldEasyName = "Time Expense " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{Employee.EmpOther1}"
                ' The Other slot number selects the matching label index: EmpOther1 reads
                ' gs_Employee_CusLabels_1, up to EmpOther5 with _5. Index 0 is the entity label
                ' itself and is always used as the prefix. Example: "Staff" and "Badge" give
                ' "Staff Badge".
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_1")
            Case "{Employee.EmpOther2}"
                ' Slot 2 reads index 2, so Staff and Shift give Staff Shift.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_2")
            Case "{Employee.EmpOther3}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_3")
            Case "{Employee.EmpOther4}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_4")
            Case "{Employee.EmpOther5}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_5")
            Case "{Client.ClientOther1}"
                ' Client custom fields use Client_CustomLabel_1 to _5, keyed by the same slot
                ' number as ClientOther1 to ClientOther5. The plain Client_CustomLabel key is the
                ' entity name.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_1")
            Case "{Client.ClientOther2}"
                ' Customer and Region stored for slot 2 give Customer Region.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_2")
            Case "{Client.ClientOther3}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_3")
            Case "{Client.ClientOther4}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_4")
            Case "{Client.ClientOther5}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_5")
            Case "{Project.ProjectOther1}"
                ' Project slots run from 1 to 7, not 5 like Employee and Client. ProjectOther7
                ' reads gs_Project_CusLabels_7. Index 0 is again the entity name.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_1")
            Case "{Project.ProjectOther2}"
                ' Job and Phase stored for slot 2 give Job Phase.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_2")
            Case "{Project.ProjectOther3}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_3")
            Case "{Project.ProjectOther4}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_4")
            Case "{Project.ProjectOther5}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_5")
            Case "{Project.ProjectOther6}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_6")
            Case "{Project.ProjectOther7}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_7")
            Case "{Payment.PayMethod}"
                gf_GetReportFieldEasyName = "Payment Method"
            Case "{TimeExpense.TEBill}"
                ' Billable is spelled out here, while TimeEntry's version ends in Bill.
                gf_GetReportFieldEasyName = "Time Expense Billable"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEBillStatus}"
                gf_GetReportFieldEasyName = "Time Expense Bill Status"
            Case "{TimeExpense.TEPosted}"
                gf_GetReportFieldEasyName = "Time Expense Approved"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEOT}"
                ' Overtime is spelled out and the code is marked Boolean.
                gf_GetReportFieldEasyName = "Time Expense Overtime"
                pFieldType = "Boolean"
            Case "{TimeExpense.IsSub}"
                ' Captioned with the fixed word Vendor and marked Boolean. The Employee IsSub code
                ' sets no type.
                gf_GetReportFieldEasyName = "Time Expense is Vendor"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEXtraWork}"
                gf_GetReportFieldEasyName = "Time Expense Extra"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEFlag1}"
                ' The three flags carry their slot number instead of a customer label, so their
                ' captions never change.
                gf_GetReportFieldEasyName = "Time Expense Flag 1"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEFlag2}"
                gf_GetReportFieldEasyName = "Time Expense Flag 2"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEFlag3}"
                gf_GetReportFieldEasyName = "Time Expense Flag 3"
                pFieldType = "Boolean"
            Case "{TimeExpense.ApprovalStatus}"
                gf_GetReportFieldEasyName = "Time Expense Approval Status"
            Case "{TimeExpense.TEMemoExists}"
                gf_GetReportFieldEasyName = "Time Expense Memo Exists"
                pFieldType = "Boolean"
            Case "{TimeExpense.TEBillRate}"
                ' The rate codes set no type, so pFieldType is left as passed.
                gf_GetReportFieldEasyName = "Time Expense Bill Rate"
            Case "{TimeExpense.TECostRate}"
                gf_GetReportFieldEasyName = "Time Expense Cost Rate"
            Case "{ExpenseLog.Reimbursable}"
                gf_GetReportFieldEasyName = "Time Expense Reimbursable"
                pFieldType = "Boolean"
            Case "{ExpenseLog.ELPaid}"
                ' This ExpenseLog code reads EC_CustomLabel rather than ELCustomLabel. Changing
                ' the EC label changes this caption too, so Item gives Item Paid to Employee.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " Paid to Employee"
                pFieldType = "Boolean"
            Case "{ExpenseLog.IsProduct}"
                ' Uses the same EC_CustomLabel prefix as the line above. Item gives Item is
                ' Product.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " is Product"
                pFieldType = "Boolean"
            Case "{Activity.IsInActive}"
                ' Marked Boolean, unlike AccountList.IsInActive further down, which sets no type.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Activity_CustomLabel") & " Is Inactive"
                pFieldType = "Boolean"
            Case "{Expense.ExpBillable}"
                ' With Item as the EC label, this reads Item Billable. ExpenseLog.ELBillable reads
                ' Expense Billable when the two labels differ.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " Billable"
                pFieldType = "Boolean"
            Case "{Expense.IsInActive}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " Is Inactive"
                pFieldType = "Boolean"
            Case "{TimeExpense.ActivityID}"
                ' Captioned with the fixed word Item, while TimeEntry.ActivityID joins two labels.
                gf_GetReportFieldEasyName = "Time Expense Item"
            Case "{ProjectControl.ProjectID}"
                ' The (PC) suffix keeps this caption apart from Project.ProjectID. With Job the
                ' two read Job ID (PC) and Job ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID (PC)"
            Case "{TimeExpense.TEBillRate}"
                gf_GetReportFieldEasyName = "Time Expense Bill Rate"
            Case "{TimeExpense.TECostRate}"
                gf_GetReportFieldEasyName = "Time Expense Cost Rate"
            Case "{FeeSchedule.Status}"
                gf_GetReportFieldEasyName = "Fee Schedule Status"
            Case "{FeeScheduleExp.Status}"
                ' The FeeScheduleExp codes get an Expense prefix to tell them from the FeeSchedule
                ' ones, as in Fee Schedule Status versus Expense Fee Schedule Status.
                gf_GetReportFieldEasyName = "Expense Fee Schedule Status"
            Case "{FeeScheduleExp.FSExpID}"
                gf_GetReportFieldEasyName = "Expense Fee Schedule ID"
            Case "{Client.EmployeeID}"
                ' As with Project.EmployeeID, a client's EmployeeID is captioned Manager, giving
                ' Customer Manager.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " Manager"
            Case "{Client.Status}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " Status"
            Case "{ProjectJournal.JDate}"
                gf_GetReportFieldEasyName = "Journal Entry Date"
            Case "{ProjectJournal.ProjectID}"
                ' The project label appears twice. With "Job" the result is "Job Journal Job ID".
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Journal " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{ProjectJournal.EmployeeID}"
                ' The project label is the prefix and the employee label names the ID. "Job" and
                ' "Staff" give "Job Journal Staff ID".
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Journal " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{ProjectJournal.JType}"
                gf_GetReportFieldEasyName = "Journal Type"
            Case "{Employee.Status}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Status"
            Case "{Employee.IsSub}"
                ' This Employee code is captioned with VNDRCustonLabel rather than the employee
                ' label, followed by " Records".
                gf_GetReportFieldEasyName = HttpContext.Current.Session("VNDRCustonLabel") & " Records"
            Case "{Employee.EmpManager}"
                ' Staff gives Staff Manager. Captions ending in Manager thus come from three
                ' different tables.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Manager"
            Case "{Project.DueDate}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("gs_Project_CusLabels_0") & " Due Date"
            ' Several codes share the caption "Account ID", here and in the TransactionDetail and
            ' VendorBill cases below. Captions are therefore not unique and cannot be used to look
            ' a field code back up.
            Case "{AccountList.AccountID}"
                gf_GetReportFieldEasyName = "Account ID"
            Case "{AccountList.AccountTypeID}"
                ' AccountList captions are fixed, and neither AccountTypeID nor IsInActive sets a
                ' type.
                gf_GetReportFieldEasyName = "Account Type"
            Case "{AccountList.IsInActive}"
                gf_GetReportFieldEasyName = "Account Is Inactive"
            Case "{PurchaseOrder.PONumber}"
                ' Purchase order captions read PurchaseOrder_CustomLabel. PO gives PO Number.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " Number"
            Case "{PurchaseOrder.VendorID}"
                ' The PO label comes first, then the vendor label from VNDRCustonLabel. PO and
                ' Supplier give PO Supplier ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " " & HttpContext.Current.Session("VNDRCustonLabel") & " ID"
            Case "{PurchaseOrder.ProjectID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{VendorBill.BillNumber}"
                ' VendorBill captions start with VNDRCustonLabel. Supplier gives Supplier Bill
                ' Number.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("VNDRCustonLabel") & " Bill Number"
            Case "{VendorBill.VendorID}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("VNDRCustonLabel") & " ID"
            Case "{VendorBill.BillDate}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("VNDRCustonLabel") & " Bill Date"
            Case "{EmployeeProjectData.StartDate}"
                ' EmployeeProjectData dates get fixed captions that begin with Allocation.
                gf_GetReportFieldEasyName = "Allocation Start Date"
            Case "{EmployeeProjectData.EndDate}"
                gf_GetReportFieldEasyName = "Allocation End Date"
            Case "{TransactionTable.isLateFeeInvoice}"
                pFieldType = "Boolean"
                ' Marked Boolean with a fixed plural caption.
                gf_GetReportFieldEasyName = "Late Fee Invoices"
            Case "{TransactionTable.ClientID}"
                ' A Customer label gives Transaction Customer ID.
                gf_GetReportFieldEasyName = "Transaction " & HttpContext.Current.Session("Client_CustomLabel") & " ID"
            Case "{RetainerHistory.TransactionInvNum}"
                gf_GetReportFieldEasyName = "Retainer Invoice Number"
            Case "{ToDoTable.EntryType}"
                gf_GetReportFieldEasyName = "To Do Entry Type"
            Case "{ToDoTable.Priority}"
                ' This caption has no table prefix. EmployeeProjectData.Priority instead gives
                ' Allocation Priority and is marked Boolean.
                gf_GetReportFieldEasyName = "Priority"
            Case "{WorkFlowView.EntryType}"
                gf_GetReportFieldEasyName = "Work Flow Entry Type"
            Case "{WorkFlowView.WorkFlowAction}"
                gf_GetReportFieldEasyName = "Work Flow Action"
            Case "{WorkFlowView.ActionBy}"
                gf_GetReportFieldEasyName = "Work Flow Action By"
            Case "{WorkFlowView.WorkFlowType}"
                gf_GetReportFieldEasyName = "Work Flow Type"
            Case "{RetainerHistory.InvoiceDate}"
                gf_GetReportFieldEasyName = "Retainer Invoice Date"
            Case "{ToDoTable.StartDate}"
                gf_GetReportFieldEasyName = "To Do Start Date"
            Case "{ToDoTable.EndDate}"
                gf_GetReportFieldEasyName = "To Do End Date"
            Case "{WorkFlowView.EventDate}"
                gf_GetReportFieldEasyName = "Work Flow Event Date"
            Case "{APTransactionTable.TransactionType}"
                ' APTransactionTable captions are plain words with no AP prefix. The exception is
                ' the date, AP Transaction Date, which stays apart from TransactionTable's
                ' Transaction Date.
                gf_GetReportFieldEasyName = "Transaction Type"
            Case "{APTransactionTable.Ref}"
                gf_GetReportFieldEasyName = "Reference"
            Case "{APTransactionTable.PayeeID}"
                gf_GetReportFieldEasyName = "Payee"
            Case "{APTransactionTable.PayeeType}"
                gf_GetReportFieldEasyName = "Payee Type"
            Case "{APTransactionDetails.DebitAccountID}"
                gf_GetReportFieldEasyName = "Debit Account"
            Case "{APTransactionDetails.CreditAccountID}"
                gf_GetReportFieldEasyName = "Credit Account"
            Case "{CheckDetails.CheckNumber}"
                gf_GetReportFieldEasyName = "Check Number"
            Case "{Deposit.DepositToAccountID}"
                gf_GetReportFieldEasyName = "Deposit To Account"
            Case "{CheckDetails.PrintStatus}"
                pFieldType = "Boolean"
                ' PrintStatus is marked Boolean and captioned To Print.
                gf_GetReportFieldEasyName = "To Print"
            Case "{DepositDetails.DepositFromAccountID}"
                gf_GetReportFieldEasyName = "Deposit From Account"
            Case "{DepositDetails.DepositorID}"
                gf_GetReportFieldEasyName = "Depositor"
            Case "{DepositDetails.DepositorType}"
                gf_GetReportFieldEasyName = "Depositor Type"
            Case "{APTransactionTable.TransactionDate}"
                gf_GetReportFieldEasyName = "AP Transaction Date"
            Case "{CheckDetails.CheckDate}"
                gf_GetReportFieldEasyName = "Check Date"
            Case "{Deposit.TransactionDate}"
                gf_GetReportFieldEasyName = "Deposit Date"
            Case "{TransactionTable.ReferenceNum}"
                gf_GetReportFieldEasyName = "Reference Number"
            Case "{TransactionTable.RFNumber}"
                gf_GetReportFieldEasyName = "Referral Number"
            Case "{ProfitAndLossCash.AccountID}"
                ' The profit and loss codes use a literal PL Cash or PL Accrual prefix. The cash
                ' and accrual versions of one field therefore get different captions.
                gf_GetReportFieldEasyName = "PL Cash Account ID"
            Case "{ProfitAndLossCash.ProjectID}"
                ' Job gives PL Cash Job ID, and the accrual code below gives PL Accrual Job ID.
                gf_GetReportFieldEasyName = "PL Cash " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{ProfitAndLossCash.EmployeeID}"
                gf_GetReportFieldEasyName = "PL Cash " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{ProfitAndLossAccrual.AccountID}"
                gf_GetReportFieldEasyName = "PL Accrual Account ID"
            Case "{ProfitAndLossAccrual.ProjectID}"
                gf_GetReportFieldEasyName = "PL Accrual " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{ProfitAndLossAccrual.EmployeeID}"
                gf_GetReportFieldEasyName = "PL Accrual " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{BudgetComparisonByActivity.ProjectID}"
                ' The Budget and Budget_1 prefixes keep the two comparison captions apart. With
                ' Job they read Budget Job ID and Budget_1 Job ID.
                gf_GetReportFieldEasyName = "Budget " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{BudgetComparisonByEmployee.ProjectID}"
                gf_GetReportFieldEasyName = "Budget_1 " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{ProfitAndLossAccrual.TEDate}"
                ' Accrual dates begin with Accrual Basis and cash dates with Cash Basis.
                gf_GetReportFieldEasyName = "Accrual Basis TE Date"
            Case "{ProfitAndLossAccrual.InvoiceDate}"
                gf_GetReportFieldEasyName = "Accrual Basis Invoice Date"
            Case "{ProfitAndLossCash.TEDate}"
                ' TEDate on the cash code is captioned Receipt Date, not TE Date as on the accrual
                ' code.
                gf_GetReportFieldEasyName = "Cash Basis Receipt Date"
            Case "{ProfitAndLossCash.Invdate}"
                gf_GetReportFieldEasyName = "Cash Basis Invoice Date"
            ' This key has no braces or table part. It matches only when callers pass exactly this
            ' literal rather than a Crystal field name.
            Case "INVOICE_PAYMENT_JOINT_FILTER"
                gf_GetReportFieldEasyName = "Invoice/Payment Date"
            Case "{TimeEntry.ApprovalStatus}"
                ' With sample labels, approval captions read Time Approval Status, Expense
                ' Approval Status, Invoice Approval Status and Supplier Bill Approval Status.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Approval Status"
            Case "{ExpenseLog.ApprovalStatus}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Approval Status"
            Case "{TransactionTable.ApprovalStatus}"
                gf_GetReportFieldEasyName = "Invoice Approval Status"
            Case "{VendorBill.ApprovalStatus}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("VNDRCustonLabel") & " Bill Approval Status"
            ' The table part is empty. The string is matched literally and the caption is fixed,
            ' with no session read.
            Case "{.QUICKBOOKS_SYNCED}"
                gf_GetReportFieldEasyName = "QuickBooks Synced"
            Case "{.PEACHTREE_SYNCED}"
                gf_GetReportFieldEasyName = "Peachtree Synced"
            Case "{.MYOB_SYNCED}"
                gf_GetReportFieldEasyName = "MYOB Synced"
            Case "{ToDoTable.Status}"
                gf_GetReportFieldEasyName = "To Do Status"
            Case "{ToDoTable.DateCompleted}"
                gf_GetReportFieldEasyName = "To Do Completed Date"
            Case "{PurchaseOrderDetail.ProjectID}"
                ' The PO label, the literal Detail, then the project label. PO and Job give PO
                ' Detail Job ID.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " Detail " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{ProfitAndLossCash.PayDate}"
                gf_GetReportFieldEasyName = "Cash Basis Payment Date"
            Case "{TransactionDetail.Date}"
                gf_GetReportFieldEasyName = "Transaction Detail Date"
            Case "{Payment.PayRef}"
                gf_GetReportFieldEasyName = "Payment Reference"
            Case "{TransactionTable.Other1}"
                ' Invoice custom fields have no entity label from session. The prefix is the
                ' literal "Invoice ", and the slot number picks gs_IR_CustLabel_1 to _5. An unset
                ' slot label gives "Invoice ".
                gf_GetReportFieldEasyName = "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_1")
            Case "{TransactionTable.Other2}"
                ' Slot 2 reads gs_IR_CustLabel_2, so Region stored there gives Invoice Region.
                gf_GetReportFieldEasyName = "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_2")
            Case "{TransactionTable.Other3}"
                gf_GetReportFieldEasyName = "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_3")
            Case "{TransactionTable.Other4}"
                gf_GetReportFieldEasyName = "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_4")
            Case "{TransactionTable.Other5}"
                gf_GetReportFieldEasyName = "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_5")
            Case "{PTORequests.ApprovalStatus}"
                pFieldType = "Boolean"
                ' Marked Boolean. The other ApprovalStatus codes here set no type.
                gf_GetReportFieldEasyName = "PTO Approval Status"
            Case "{TimeEntry.Other1}"
                ' Time entry slots run from 1 to 6 and read gs_TimeEntry_CusLabels_n for slot n.
                ' The TECustomLabel value is the prefix. With "Time" and "Task Code", slot 1 gives
                ' "Time Task Code".
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_1")
            Case "{TimeEntry.Other2}"
                ' Time and Client Ref stored for slot 2 give Time Client Ref.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_2")
            Case "{TimeEntry.Other3}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_3")
            Case "{TimeEntry.Other4}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_4")
            Case "{TimeEntry.Other5}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_5")
            Case "{TimeEntry.Other6}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_6")
            Case "{ExpenseLog.Other1}"
                ' Expense log slots mirror the time entry ones: 1 to 6 from
                ' gs_ExpenseLog_CusLabels_n, prefixed by ELCustomLabel.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_1")
            Case "{ExpenseLog.Other2}"
                ' Expense and Receipt stored for slot 2 give Expense Receipt.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_2")
            Case "{ExpenseLog.Other3}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_3")
            Case "{ExpenseLog.Other4}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_4")
            Case "{ExpenseLog.Other5}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_5")
            Case "{ExpenseLog.Other6}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_6")
            Case "{TimeExpense.Other1}"
                ' Unlike TimeEntry and ExpenseLog, the combined TimeExpense slots use fixed
                ' captions numbered 1 to 6. They do not change with customer labels.
                gf_GetReportFieldEasyName = "Time Expense Custom 1"
            Case "{TimeExpense.Other2}"
                gf_GetReportFieldEasyName = "Time Expense Custom 2"
            Case "{TimeExpense.Other3}"
                gf_GetReportFieldEasyName = "Time Expense Custom 3"
            Case "{TimeExpense.Other4}"
                gf_GetReportFieldEasyName = "Time Expense Custom 4"
            Case "{TimeExpense.Other5}"
                gf_GetReportFieldEasyName = "Time Expense Custom 5"
            Case "{TimeExpense.Other6}"
                gf_GetReportFieldEasyName = "Time Expense Custom 6"
            Case "{EmployeeProjectData.ProjectID}"
                ' Allocation captions use the literal "Allocation " before the project or employee
                ' label. "Job" gives "Allocation Job ID".
                gf_GetReportFieldEasyName = "Allocation " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
            Case "{EmployeeProjectData.EmployeeID}"
                ' Staff gives Allocation Staff ID.
                gf_GetReportFieldEasyName = "Allocation " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
            Case "{EmployeeProjectData.Priority}"
                pFieldType = "Boolean"
                gf_GetReportFieldEasyName = "Allocation Priority"
            Case "{TransactionDetailCash.Date}"
                ' The cash version of the detail date. TransactionDetail.Date gives Transaction
                ' Detail Date instead.
                gf_GetReportFieldEasyName = "Cash Transaction Date"
            Case "{PTORequests.DateRequested}"
                gf_GetReportFieldEasyName = "PTO Request Date"
            Case "{PTORequests.StartDate}"
                gf_GetReportFieldEasyName = "PTO Start Date"
            Case "{TransactionSummary.TransactionDate}"
                gf_GetReportFieldEasyName = "Transaction Summary Date"
            Case "{BalanceSheetCash.Date}"
                ' The cash and accrual balance sheet codes use different field names and get
                ' captions Balance Sheet Date and Balance Sheet Transaction Date.
                gf_GetReportFieldEasyName = "Balance Sheet Date"
            Case "{BalanceSheetAccrual.TransactionDate}"
                gf_GetReportFieldEasyName = "Balance Sheet Transaction Date"
            Case "{PurchaseOrder.PODate}"
                ' PO gives PO Date.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " Date"
            Case "{ClassList.ClassName}"
                gf_GetReportFieldEasyName = "Class"
            Case "{TimeExpense.DataTbl}"
                gf_GetReportFieldEasyName = "Time Expense Type"
                ' Marked Boolean and captioned Time Expense Type.
                pFieldType = "Boolean"
            Case "{ExpenseLog.ExpType}"
                pFieldType = "Boolean"
                ' Both type codes are marked Boolean but use different prefixes. With sample
                ' labels, ExpenseLog gives Expense Type and Expense gives Item Type.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Type"
            Case "{Expense.ExpType}"
                pFieldType = "Boolean"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("EC_CustomLabel") & " Type"
            Case "{TimeExpense.CreatedOn}"
                ' Create date captions are fixed for TimeExpense but label-prefixed for TimeEntry
                ' and ExpenseLog, as in Time Create Date.
                gf_GetReportFieldEasyName = "Time Expense Create Date"
            Case "{TimeEntry.CreatedOn}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("TECustomLabel") & " Create Date"
            Case "{ExpenseLog.CreatedOn}"
                gf_GetReportFieldEasyName = HttpContext.Current.Session("ELCustomLabel") & " Create Date"
            Case "{Client.ClientSince}"
                ' A Customer label gives Customer Since.
                gf_GetReportFieldEasyName = HttpContext.Current.Session("Client_CustomLabel") & " Since"
            Case "{TransactionDetail.AccountID}"
                ' This caption matches AccountList.AccountID above, so a filter list can show two
                ' entries with the same text.
                gf_GetReportFieldEasyName = "Account ID"
            Case "{VendorBill.APAccountID}"
                gf_GetReportFieldEasyName = "Account ID"
            Case "{ToDoTable.LinkedRecordID}"
                ' The caption carries no table name, so it reads the same whatever kind of record
                ' the linked ID points to.
                gf_GetReportFieldEasyName = "ID"
        End Select
    End Function

End Module
