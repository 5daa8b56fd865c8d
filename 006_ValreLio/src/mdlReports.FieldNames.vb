Imports System.Web
Imports System.web.ui
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Module mdlReports

    ''' <summary>
    ''' Maps a report filter's display name to its Crystal Reports field reference in {Table.Field}
    ''' form. Many names are built at call time from the current session's custom labels, so the
    ''' same filter can have a different name for each customer. Only cases that need typed values
    ''' write pFieldType, as "Boolean" or "Integer". Every other case leaves it exactly as the
    ''' caller passed it, so a caller that reuses the variable across calls must reset it first.
    ''' </summary>
    Public Function gf_GetReportFieldName(pName As String, ByRef pFieldType As String) As String
        ' Stays empty when no case matches, so callers get an empty string rather than an error
        ' for an unknown name.
        Dim wsFieldName As String = ""

        ' Select Case checks the cases top to bottom, evaluates each Case expression only until
        ' one matches, and runs only the first match. When two session labels make the same text,
        ' the earlier case wins. Every label lookup goes through HttpContext.Current.Session, so
        ' calling this outside a request with session state throws a NullReferenceException.
        Select Case pName
            ' A session entry that is missing comes back as Nothing, and & treats Nothing as an
            ' empty string. The case text is then just the literal suffix, here " Date Hired" with
            ' its leading space.
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Date Hired"
                ' With the employee label "Staff", only the exact name "Staff Date Hired" lands
                ' here. No type is written, so pFieldType keeps the value the caller passed in.
                ' When a name matches nothing, every Case expression down the list is built in
                ' turn, so one call can read the same session labels many times.
                wsFieldName = "{Employee.EmpDateHired}"
            ' This sits above the time-entry date case further down. If ELCustomLabel and
            ' TECustomLabel held the same word, "<word> Date" would always resolve to the expense
            ' log date.
            Case HttpContext.Current.Session("ELCustomLabel") & " Date"
                ' With the expense log label "Expense", the name "Expense Date" maps here. The
                ' purchase order date case near the end also builds "<label> Date". It is tested
                ' later, so a purchase order label equal to the expense log label would also send
                ' that name here.
                wsFieldName = "{ExpenseLog.ELDate}"
            ' Fixed names such as this one read no session label, so their text is the same for
            ' every customer. If the expense log label were "Payment", the previous case would
            ' build the same text "Payment Date" and take the name first.
            Case "Payment Date"
                wsFieldName = "{Payment.PayDate}"
            ' With the project label "Job", the name "Job Start Date" maps here. The later "Job
            ' Due Date" case reads a different column of the same Project table.
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Start Date"
                wsFieldName = "{Project.ProjectStartDate}"
            ' With the time-entry label "Timesheet", the name "Timesheet Date" maps to
            ' TimeEntry.TEDate. "Time Expense Date", two cases on, reads the separate TimeExpense
            ' table.
            Case HttpContext.Current.Session("TECustomLabel") & " Date"
                wsFieldName = "{TimeEntry.TEDate}"
            ' Transaction Date and Invoice Date both read TransactionTable but return different
            ' columns. Only the display name the caller sends decides which one.
            Case "Transaction Date"
                wsFieldName = "{TransactionTable.TransactionDate}"
            Case "Invoice Date"
                wsFieldName = "{TransactionTable.InvoiceDate}"
            ' This name reads no label, so its wording stays fixed even when the time-entry label
            ' changes.
            Case "Time Expense Date"
                wsFieldName = "{TimeExpense.TEDate}"
            ' With the budget label "Plan", the name "Financial Plan Name" maps here.
            Case "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " Name"
                wsFieldName = "{BudgetAccount.Name}"
            ' The match text has two spaces before "Start Date" and before "End Date". Callers
            ' must send that spacing for these two cases to match.
            Case "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & "  Start Date"
                wsFieldName = "{BudgetAccount.StartDate}"
            Case "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & "  End Date"
                wsFieldName = "{BudgetAccount.EndDate}"

            ' This is a fixed name with no session label, and its result is on the account list
            ' rather than a transaction table.
            Case "Tax Line"
                wsFieldName = "{AccountList.TaxLine}"

            ' Activity=========================================================
            Case HttpContext.Current.Session("Activity_CustomLabel") & " ID"
                ' With the activity label "Task", the name "Task ID" maps here. This is the first
                ' of several "<label> ID" cases. If the activity label matched the budget, client,
                ' employee, expense or project label, "<label> ID" would resolve here because this
                ' case is tested first.
                wsFieldName = "{Activity.ActivityID}"

            ' The Boolean type tells the caller to supply a yes/no value for this filter rather
            ' than text.
            Case HttpContext.Current.Session("Activity_CustomLabel") & " Billable"
                pFieldType = "Boolean"
                ' The order of the two assignments has no effect. Both are plain assignments, and
                ' nothing reads them until the function returns.
                wsFieldName = "{Activity.ActivityBillable}"

            Case HttpContext.Current.Session("Activity_CustomLabel") & " Group"
                ' The group name returns ActivityGroup.AGID, the group table's own key, rather
                ' than a column of the Activity table.
                wsFieldName = "{ActivityGroup.AGID}"

            ' Budget=========================================================
            Case HttpContext.Current.Session("Budget_CustomLabel") & " ID"
                ' Budget ID is tested after the activity ID case. A budget label equal to the
                ' activity label would make "<label> ID" return Activity.ActivityID instead.
                wsFieldName = "{Budget.BudgetID}"

                ' Client=========================================================
            Case HttpContext.Current.Session("Client_CustomLabel") & " ID"
                ' With the client label "Customer", "Customer ID" lands here and "Customer Zip
                ' Code" on the next case. The client key is also reachable on Payment, Project and
                ' TransactionTable through their own prefixed names.
                wsFieldName = "{Client.ClientID}"
            Case HttpContext.Current.Session("Client_CustomLabel") & " Zip Code"
                wsFieldName = "{Client.ClientZip}"
            Case HttpContext.Current.Session("Client_CustomLabel") & " Group"
                ' As with activities, the group name maps to the group table's key rather than to
                ' a Client column.
                wsFieldName = "{ClientGroup.CGID}"

                ' Employee=========================================================
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                ' With the employee label "Staff", "Staff ID" lands here. The vendor ID case near
                ' the end also builds "<label> ID", so with a vendor label equal to the employee
                ' label this case takes the name first.
                wsFieldName = "{Employee.EmployeeID}"
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Department"
                ' Department and title are plain Employee columns, and neither case sets
                ' pFieldType.
                wsFieldName = "{Employee.EmpDepartment}"
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Title"
                wsFieldName = "{Employee.EmpTitle}"
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Group"
                wsFieldName = "{EmployeeGroup.EGID}"

                ' Expense=========================================================
            Case HttpContext.Current.Session("EC_CustomLabel") & " ID"
                ' Expense ID uses EC_CustomLabel, a separate label from ELCustomLabel used by the
                ' expense log cases. So "<expense label> ID" and the expense log names can carry
                ' different words for the same customer.
                wsFieldName = "{Expense.ExpID}"
            Case HttpContext.Current.Session("EC_CustomLabel") & " Group"
                wsFieldName = "{ExpenseGroup.XGID}"

                ' Expense Log=========================================================
            Case HttpContext.Current.Session("ELCustomLabel") & " Billable"
                pFieldType = "Boolean"
                ' With both the expense log label and the expense label set to "Expense", "Expense
                ' Billable" stops here and returns ExpenseLog.ELBillable. The later
                ' Expense.ExpBillable case is reached only when the two labels differ.
                wsFieldName = "{ExpenseLog.ELBillable}"

            Case HttpContext.Current.Session("ELCustomLabel") & " Billed"
                ' Unlike the Billable case just before it, this case leaves pFieldType untouched.
                wsFieldName = "{ExpenseLog.ELBilled}"

            ' Two labels make up this name. With the expense log label "Expense" and the employee
            ' label "Staff", the name "Expense Staff ID" maps to ExpenseLog.EmployeeID.
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                ' A session value that is not a string is turned into its text form by &. If the
                ' employee label is missing, the case text becomes "Expense  ID" with two spaces,
                ' because the separator is still joined in.
                wsFieldName = "{ExpenseLog.EmployeeID}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("EC_CustomLabel") & " ID"
                ' With the expense log label "Expense" and the expense label "Item", the name
                ' "Expense Item ID" maps to ExpenseLog.ExpID.
                wsFieldName = "{ExpenseLog.ExpID}"
            ' The flag's display text is itself a session label. A customer who renames flag 1
            ' changes the name this case matches, but the field stays ELFlag1.
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("ELCustomLabelFlag1")
                ' With the expense log label "Expense" and flag 1 labelled "Reviewed", the name
                ' "Expense Reviewed" maps here. If the flag label is missing, the case text is
                ' "Expense" followed by a trailing space.
                pFieldType = "Boolean"
                wsFieldName = "{ExpenseLog.ELFlag1}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("ELCustomLabelFlag2")
                pFieldType = "Boolean"
                wsFieldName = "{ExpenseLog.ELFlag2}"
            ' If two flag labels hold the same text, the lower-numbered flag wins, because its
            ' case is tested first.
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("ELCustomLabelFlag3")
                pFieldType = "Boolean"
                wsFieldName = "{ExpenseLog.ELFlag3}"
            ' The display word "Approved" reads the ELPosted column. The time-entry "Approved"
            ' case is tested later, so equal expense log and time-entry labels send "<label>
            ' Approved" here.
            Case HttpContext.Current.Session("ELCustomLabel") & " Approved"
                pFieldType = "Boolean"
                wsFieldName = "{ExpenseLog.ELPosted}"

            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the expense log label "Expense" and the project label "Job", "Expense Job
                ' ID" maps here.
                wsFieldName = "{ExpenseLog.ProjectID}"

                ' Fee Schedule=====================================================
            Case "Fee Schedule ID"
                ' This is a fixed name. The expense fee schedule has its own names further down,
                ' "Expense Fee Schedule ID" and "Expense Fee Schedule Status".
                wsFieldName = "{FeeSchedule.FSID}"

                ' Payment  ========================================================================================================
            Case "Payment ID"
                ' Only the payment ID cases mark their value as "Integer". Other ID cases leave
                ' pFieldType alone.
                pFieldType = "Integer"
                wsFieldName = "{Payment.PayID}"
            Case "Payment " & HttpContext.Current.Session("Client_CustomLabel") & " ID"
                ' With the client label "Customer", "Payment Customer ID" maps to the client key
                ' stored on the payment record.
                wsFieldName = "{Payment.ClientID}"
            Case "Payment Retainer"
                pFieldType = "Boolean"
                ' "Payment Retainer" is typed Boolean, so the caller gets a yes/no filter on
                ' Payment.PayRetainer.
                wsFieldName = "{Payment.PayRetainer}"

                ' Project =====================================================
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the project label "Job", "Job ID" maps here. An activity, budget, client,
                ' employee or expense label equal to "Job" would take this name in an earlier case
                ' first.
                wsFieldName = "{Project.ProjectID}"
            ' With the project label "Job" and the budget label "Plan", the name "Job Plan ID"
            ' maps to Project.BudgetID.
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("Budget_CustomLabel") & " ID"
                wsFieldName = "{Project.BudgetID}"

            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("Client_CustomLabel") & " ID"
                ' With the project label "Job" and the client label "Customer", "Job Customer ID"
                ' maps to Project.ClientID.
                wsFieldName = "{Project.ClientID}"
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Contract Type"
                wsFieldName = "{Project.ProjectConType}"
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Fee Schedule"
                ' "Job Fee Schedule" returns Project.FSID, the fee schedule key held on the
                ' project, not the FeeSchedule table's own ID.
                wsFieldName = "{Project.FSID}"
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Manager"
                ' The manager name returns Project.EmployeeID, so a manager filter compares
                ' employee keys.
                wsFieldName = "{Project.EmployeeID}"
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Status"
                wsFieldName = "{Project.ProjectStatus}"
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Group"
                ' Like the other group names, this returns the group table's key,
                ' ProjectGroup.PGID.
                wsFieldName = "{ProjectGroup.PGID}"

                ' Time Entry =====================================================
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("Activity_CustomLabel") & " ID"
                ' With the time-entry label "Timesheet" and the activity label "Task", "Timesheet
                ' Task ID" maps here.
                wsFieldName = "{TimeEntry.ActivityID}"
            ' Cases compare whole strings, not prefixes. So "<label> Bill" and "<label> Bill
            ' Status" below reach different fields.
            Case HttpContext.Current.Session("TECustomLabel") & " Bill"
                pFieldType = "Boolean"
                wsFieldName = "{TimeEntry.TEBill}"
            Case HttpContext.Current.Session("TECustomLabel") & " Bill Status"
                wsFieldName = "{TimeEntry.TEBillStatus}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                ' With the time-entry label "Timesheet" and the employee label "Staff", "Timesheet
                ' Staff ID" maps here.
                wsFieldName = "{TimeEntry.EmployeeID}"
            Case HttpContext.Current.Session("TECustomLabel") & " Extra Work"
                pFieldType = "Boolean"
                wsFieldName = "{TimeEntry.TEXtraWork}"
            Case HttpContext.Current.Session("TECustomLabel") & " Approved"
                pFieldType = "Boolean"
                ' If the expense log and time-entry labels were the same word, "<word> Approved"
                ' would return ExpenseLog.ELPosted from the earlier case instead of this one.
                wsFieldName = "{TimeEntry.TEPosted}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("TECustomLabelFlag1")
                pFieldType = "Boolean"
                ' This follows the same flag pattern as the expense log flags. The name is the
                ' time-entry label, a space, then the flag's own session label. The column stays
                ' TEFlag1 whatever the flag is called.
                wsFieldName = "{TimeEntry.TEFlag1}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("TECustomLabelFlag2")
                pFieldType = "Boolean"
                wsFieldName = "{TimeEntry.TEFlag2}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("TECustomLabelFlag3")
                pFieldType = "Boolean"
                wsFieldName = "{TimeEntry.TEFlag3}"
            Case HttpContext.Current.Session("TECustomLabel") & " OT"
                pFieldType = "Boolean"
                wsFieldName = "{TimeEntry.TEOT}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the labels "Timesheet" and "Job", "Timesheet Job ID" maps here.
                wsFieldName = "{TimeEntry.ProjectID}"
            Case HttpContext.Current.Session("TECustomLabel") & " Approved"
                wsFieldName = "{TimeEntry.TEPosted}"

                ' Transaction=====================================================
            Case "Invoice Number"
                ' "Invoice Number" reads TransactionTable. "Retainer Invoice Number" further down
                ' reads the column of the same name on RetainerHistory.
                wsFieldName = "{TransactionTable.TransactionInvNum}"
            Case "Transaction Pay ID"
                pFieldType = "Integer"
                ' This reads the PayID column of TransactionTable, the payment key as stored on a
                ' transaction, while "Payment ID" reads the Payment table's own key.
                wsFieldName = "{TransactionTable.PayID}"

            Case "Transaction " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the project label "Job", "Transaction Job ID" maps here.
                wsFieldName = "{TransactionTable.ProjectID}"

            ' The parent link is read from the Project table itself, not from a separate parent
            ' table.
            Case "Parent " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the project label "Job", the name to send is "Parent Job ID".
                wsFieldName = "{Project.ParentProjectID}"

                'Time Expense=====================================================
            Case "Time Expense " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the project label "Job", "Time Expense Job ID" maps here. The employee
                ' counterpart follows in the next case.
                wsFieldName = "{TimeExpense.ProjectID}"
            Case "Time Expense " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                wsFieldName = "{TimeExpense.EmployeeID}"

                'Employee Other  =================================================
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_1"), HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_2"), HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_3"), HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_4"), HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_5")
                ' The outer Case list routes any of the five employee custom-field names here, and
                ' this inner Select picks the column. Any slot added later must go in both lists.
                ' A name in the outer list only would fall through here and return an empty
                ' string. If two custom labels held the same text, the lower-numbered column wins.
                Select Case pName
                    ' Example: with the employee label "Staff" and custom label 2 "Shirt Size",
                    ' "Staff Shirt Size" passes the outer list on its second entry. It skips this
                    ' inner case and matches the next one, returning EmpOther2.
                    Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_1")
                        wsFieldName = "{Employee.EmpOther1}"
                    Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_2")
                        wsFieldName = "{Employee.EmpOther2}"
                    Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_3")
                        wsFieldName = "{Employee.EmpOther3}"
                    Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_4")
                        wsFieldName = "{Employee.EmpOther4}"
                    ' A slot whose label is missing builds "Staff" followed by a trailing space. A
                    ' name of exactly that text is therefore routed to the lowest-numbered slot
                    ' with a missing label.
                    Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " " & HttpContext.Current.Session("gs_Employee_CusLabels_5")
                        wsFieldName = "{Employee.EmpOther5}"
                End Select

                'Client Other  =================================================
            Case HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_1"), HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_2"), HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_3"), HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_4"), HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_5")
                ' Same two-level match as the employee custom fields, over five client custom
                ' columns. The outer and inner lists must stay in step.
                Select Case pName
                    ' With the client label "Customer" and custom label 1 "Region", "Customer
                    ' Region" passes the outer list and matches here, returning ClientOther1.
                    Case HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_1")
                        wsFieldName = "{Client.ClientOther1}"
                    Case HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_2")
                        wsFieldName = "{Client.ClientOther2}"
                    Case HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_3")
                        wsFieldName = "{Client.ClientOther3}"
                    Case HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_4")
                        wsFieldName = "{Client.ClientOther4}"
                    Case HttpContext.Current.Session("Client_CustomLabel") & " " & HttpContext.Current.Session("Client_CustomLabel_5")
                        wsFieldName = "{Client.ClientOther5}"
                End Select

                'Project Other  =================================================
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_1"), HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_2"), HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_3"), HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_4"), HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_5"), HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_6"), HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_7")
                ' The project has seven custom columns, one more pair than employee or client.
                ' Keep the outer list and this inner Select the same length.
                Select Case pName
                    ' With the project label "Job" and custom label 7 "Phase", "Job Phase" passes
                    ' the outer list on its last entry. It then walks down this inner Select to
                    ' ProjectOther7.
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_1")
                        wsFieldName = "{Project.ProjectOther1}"
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_2")
                        wsFieldName = "{Project.ProjectOther2}"
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_3")
                        wsFieldName = "{Project.ProjectOther3}"
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_4")
                        wsFieldName = "{Project.ProjectOther4}"
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_5")
                        wsFieldName = "{Project.ProjectOther5}"
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_6")
                        wsFieldName = "{Project.ProjectOther6}"
                    Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " " & HttpContext.Current.Session("gs_Project_CusLabels_7")
                        wsFieldName = "{Project.ProjectOther7}"
                End Select

            ' This is a fixed name on the Payment table. "Payment Reference" near the end reads
            ' Payment.PayRef in the same way.
            Case "Payment Method"
                wsFieldName = "{Payment.PayMethod}"
            ' The fixed "Time Expense" names in this run read no session label. A session-built
            ' case earlier in the list can still take one of them. If the expense log label were
            ' "Time Expense", "Time Expense Billable" would stop at the expense log Billable case
            ' first.
            Case "Time Expense Billable"
                wsFieldName = "{TimeExpense.TEBill}"
                pFieldType = "Boolean"
            Case "Time Expense Bill Status"
                wsFieldName = "{TimeExpense.TEBillStatus}"
            Case "Time Expense Approved"
                wsFieldName = "{TimeExpense.TEPosted}"
                pFieldType = "Boolean"
            Case "Time Expense Overtime"
                wsFieldName = "{TimeExpense.TEOT}"
                pFieldType = "Boolean"
            Case "Time Expense is Vendor"
                ' "is Vendor" reads the IsSub column. A column of the same name on Employee is
                ' reached through "<vendor label> Records".
                wsFieldName = "{TimeExpense.IsSub}"
                pFieldType = "Boolean"
            Case "Time Expense Extra"
                wsFieldName = "{TimeExpense.TEXtraWork}"
                pFieldType = "Boolean"
            Case "Time Expense Flag 1"
                wsFieldName = "{TimeExpense.TEFlag1}"
                pFieldType = "Boolean"
            Case "Time Expense Flag 2"
                wsFieldName = "{TimeExpense.TEFlag2}"
                pFieldType = "Boolean"
            Case "Time Expense Flag 3"
                wsFieldName = "{TimeExpense.TEFlag3}"
                pFieldType = "Boolean"
            Case "Time Expense Approval Status"
                ' Every approval status case in the list, for time expense, time entry, expense
                ' log, invoice, vendor bill and PTO, sets pFieldType to "Boolean".
                wsFieldName = "{TimeExpense.ApprovalStatus}"
                pFieldType = "Boolean"
            Case "Time Expense Memo Exists"
                wsFieldName = "{TimeExpense.TEMemoExists}"
                pFieldType = "Boolean"
            Case "Time Expense Bill Rate"
                wsFieldName = "{TimeExpense.TEBillRate}"
                pFieldType = "Boolean"
            Case "Time Expense Cost Rate"
                wsFieldName = "{TimeExpense.TECostRate}"
                pFieldType = "Boolean"
            Case "Time Expense Reimbursable"
                wsFieldName = "{ExpenseLog.Reimbursable}"
                pFieldType = "Boolean"

                ' Expense Log=========================================================
            Case HttpContext.Current.Session("EC_CustomLabel") & " Paid to Employee"
                ' With the expense label "Item", "Item Paid to Employee" maps to a column on
                ' ExpenseLog, even though the name uses the expense label rather than the expense
                ' log label. The "is Product" case that follows does the same.
                wsFieldName = "{ExpenseLog.ELPaid}"
                pFieldType = "Boolean"
            Case HttpContext.Current.Session("EC_CustomLabel") & " is Product"
                wsFieldName = "{ExpenseLog.IsProduct}"
                pFieldType = "Boolean"

                ' Activity ==================================================
            Case HttpContext.Current.Session("Activity_CustomLabel") & " Is Inactive"
                ' With the activity label "Task", "Task Is Inactive" maps here. The expense "Is
                ' Inactive" case below reads Expense.IsInActive instead.
                wsFieldName = "{Activity.IsInActive}"
                pFieldType = "Boolean"
                ' Expense Log=========================================================
            Case HttpContext.Current.Session("EC_CustomLabel") & " Billable"
                ' This case and the next one point at the Expense table, unlike the two cases
                ' above that use the same expense label but read ExpenseLog.
                wsFieldName = "{Expense.ExpBillable}"
                pFieldType = "Boolean"
            Case HttpContext.Current.Session("EC_CustomLabel") & " Is Inactive"
                wsFieldName = "{Expense.IsInActive}"
                pFieldType = "Boolean"
            Case "Time Expense Item"
                ' "Time Expense Item" returns the ActivityID column of TimeExpense, so an item
                ' filter compares activity keys.
                wsFieldName = "{TimeExpense.ActivityID}"
            ' The literal " (PC)" suffix keeps this name apart from the plain project ID case
            ' higher up, which maps to the Project table.
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID (PC)"
                wsFieldName = "{ProjectControl.ProjectID}"

            Case "Time Expense Bill Rate"
                wsFieldName = "{TimeExpense.TEBillRate}"
            Case "Time Expense Cost Rate"
                wsFieldName = "{TimeExpense.TECostRate}"
            Case "Fee Schedule Status"
                ' Each fee schedule table has a Status name. The plain one reads FeeSchedule, and
                ' the "Expense" one reads FeeScheduleExp.
                wsFieldName = "{FeeSchedule.Status}"
            Case "Expense Fee Schedule Status"
                wsFieldName = "{FeeScheduleExp.Status}"
            Case "Expense Fee Schedule ID"
                wsFieldName = "{FeeScheduleExp.FSExpID}"
            Case HttpContext.Current.Session("Client_CustomLabel") & " Manager"
                ' With the client label "Customer", "Customer Manager" returns Client.EmployeeID.
                ' This matches the project manager case, which also returns an employee key.
                wsFieldName = "{Client.EmployeeID}"
            Case HttpContext.Current.Session("Client_CustomLabel") & " Status"
                wsFieldName = "{Client.Status}"
                'Project Journal
            Case "Journal Entry Date"
                ' This fixed name reads ProjectJournal's date, and its two ID names follow.
                wsFieldName = "{ProjectJournal.JDate}"
            ' The project label appears twice in this name. With the project label "Job", the name
            ' "Job Journal Job ID" maps to ProjectJournal.ProjectID.
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Journal " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                wsFieldName = "{ProjectJournal.ProjectID}"
            ' With the project label "Job" and the employee label "Staff", the name "Job Journal
            ' Staff ID" maps to ProjectJournal.EmployeeID.
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Journal " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                wsFieldName = "{ProjectJournal.EmployeeID}"
            Case "Journal Type"
                pFieldType = "Boolean"
                ' pFieldType is set to "Boolean" here, as for other type and code names such as
                ' Account Type and Transaction Type.
                wsFieldName = "{ProjectJournal.JType}"
                'End Project Journal
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Status"
                ' With the employee label "Staff", "Staff Status" maps here. The project and
                ' client status cases are tested earlier, so a project or client label equal to
                ' the employee label sends "<label> Status" to those tables instead.
                wsFieldName = "{Employee.Status}"
            Case HttpContext.Current.Session("VNDRCustonLabel") & " Records"
                pFieldType = "Boolean"
                ' With the vendor label "Vendor", "Vendor Records" maps to Employee.IsSub. Vendor
                ' records are therefore picked out by a flag on the Employee table.
                wsFieldName = "{Employee.IsSub}"
            Case HttpContext.Current.Session("gs_Employee_CusLabels_0") & " Manager"
                ' The employee manager reads EmpManager, a column on Employee itself, while the
                ' project and client manager cases read EmployeeID.
                wsFieldName = "{Employee.EmpManager}"
            Case HttpContext.Current.Session("gs_Project_CusLabels_0") & " Due Date"
                wsFieldName = "{Project.DueDate}"
            Case "Account ID"
                wsFieldName = "{AccountList.AccountID}"
            Case "Time Expense Income AccountID"
                ' The income and expense account IDs come in pairs for TimeExpense, ExpenseLog and
                ' TimeEntry. The fixed "Time Expense" pair reads no label, while the other two
                ' pairs are prefixed with their labels.
                wsFieldName = "{TimeExpense.IncomeAccountID}"
            Case "Time Expense Expense AccountID"
                wsFieldName = "{TimeExpense.ExpenseAccountID}"
            Case HttpContext.Current.Session("ELCustomLabel") & " Income AccountID"
                ' With the expense log label "Expense", "Expense Income AccountID" maps here.
                ' "AccountID" is written as one word in every one of these names.
                wsFieldName = "{ExpenseLog.IncomeAccountID}"
            Case HttpContext.Current.Session("ELCustomLabel") & " Expense AccountID"
                wsFieldName = "{ExpenseLog.ExpenseAccountID}"
            Case HttpContext.Current.Session("TECustomLabel") & " Income AccountID"
                wsFieldName = "{TimeEntry.IncomeAccountID}"
            Case HttpContext.Current.Session("TECustomLabel") & " Expense AccountID"
                wsFieldName = "{TimeEntry.ExpenseAccountID}"
            Case "Account Type"
                pFieldType = "Boolean"
                wsFieldName = "{AccountList.AccountTypeID}"
            Case "Account Is Inactive"
                pFieldType = "Boolean"
                wsFieldName = "{AccountList.IsInActive}"
            Case HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " Number"
                ' With the purchase order label "PO", "PO Number" maps here.
                wsFieldName = "{PurchaseOrder.PONumber}"
            Case HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " " & HttpContext.Current.Session("VNDRCustonLabel") & " ID"
                ' With the labels "PO" and "Vendor", "PO Vendor ID" returns the vendor key held on
                ' the purchase order.
                wsFieldName = "{PurchaseOrder.VendorID}"
            Case HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the labels "PO" and "Job", "PO Job ID" returns PurchaseOrder.ProjectID. "PO
                ' Detail Job ID" further down returns the detail line's project instead.
                wsFieldName = "{PurchaseOrder.ProjectID}"
            Case HttpContext.Current.Session("VNDRCustonLabel") & " Bill Number"
                wsFieldName = "{VendorBill.BillNumber}"
            Case HttpContext.Current.Session("VNDRCustonLabel") & " ID"
                ' With the vendor label "Vendor", "Vendor ID" returns the vendor key on bills. The
                ' purchase order's vendor key needs the "<PO label> <vendor label> ID" name.
                wsFieldName = "{VendorBill.VendorID}"
            Case HttpContext.Current.Session("VNDRCustonLabel") & " Bill Date"
                wsFieldName = "{VendorBill.BillDate}"
            Case "Allocation Start Date"
                ' The allocation names read EmployeeProjectData. The project, employee and
                ' priority names for the same table appear later.
                wsFieldName = "{EmployeeProjectData.StartDate}"
            Case "Allocation End Date"
                wsFieldName = "{EmployeeProjectData.EndDate}"
            Case "Late Fee Invoices"
                pFieldType = "Boolean"
                wsFieldName = "{TransactionTable.isLateFeeInvoice}"
            Case "Transaction " & HttpContext.Current.Session("Client_CustomLabel") & " ID"
                wsFieldName = "{TransactionTable.ClientID}"

            Case "Retainer Invoice Number"
                wsFieldName = "{RetainerHistory.TransactionInvNum}"
            Case "To Do Entry Type"
                pFieldType = "Boolean"
                ' The To Do entry type and Priority are typed Boolean. The To Do dates and status
                ' further down leave pFieldType untouched.
                wsFieldName = "{ToDoTable.EntryType}"
            Case "Priority"
                pFieldType = "Boolean"
                ' "Priority" is a bare name with no table word. The allocation priority uses
                ' "Allocation Priority" instead.
                wsFieldName = "{ToDoTable.Priority}"
            Case "Work Flow Entry Type"
                pFieldType = "Boolean"
                ' The work flow names read WorkFlowView. Only the entry type and action are typed
                ' Boolean; "Action By" and "Work Flow Type" are not.
                wsFieldName = "{WorkFlowView.EntryType}"
            Case "Work Flow Action"
                pFieldType = "Boolean"
                wsFieldName = "{WorkFlowView.WorkFlowAction}"
            Case "Work Flow Action By"
                wsFieldName = "{WorkFlowView.ActionBy}"
            Case "Work Flow Type"
                wsFieldName = "{WorkFlowView.WorkFlowType}"
            Case "Retainer Invoice Date"
                wsFieldName = "{RetainerHistory.InvoiceDate}"
            Case "To Do Start Date"
                wsFieldName = "{ToDoTable.StartDate}"
            Case "To Do End Date"
                wsFieldName = "{ToDoTable.EndDate}"
            Case "Work Flow Event Date"
                wsFieldName = "{WorkFlowView.EventDate}"
            Case "Transaction Type"
                pFieldType = "Boolean"
                ' The AP names read APTransactionTable, which is separate from the
                ' TransactionTable used by the invoice names.
                wsFieldName = "{APTransactionTable.TransactionType}"
            Case "Reference"
                wsFieldName = "{APTransactionTable.Ref}"
            Case "Payee"
                wsFieldName = "{APTransactionTable.PayeeID}"
            Case "Payee Type"
                pFieldType = "Boolean"
                wsFieldName = "{APTransactionTable.PayeeType}"
            Case "Debit Account"
                ' Debit and credit accounts come from the detail table, APTransactionDetails,
                ' rather than from the AP header.
                wsFieldName = "{APTransactionDetails.DebitAccountID}"
            Case "Credit Account"
                wsFieldName = "{APTransactionDetails.CreditAccountID}"
            Case "Check Number"
                ' The check names read CheckDetails. "To Print" reads the print status column and
                ' is typed Boolean.
                wsFieldName = "{CheckDetails.CheckNumber}"
            Case "Deposit To Account"
                ' The deposit header holds the to-account. The from-account, depositor and
                ' depositor type come from DepositDetails.
                wsFieldName = "{Deposit.DepositToAccountID}"
            Case "To Print"
                pFieldType = "Boolean"
                wsFieldName = "{CheckDetails.PrintStatus}"
            Case "Deposit From Account"
                wsFieldName = "{DepositDetails.DepositFromAccountID}"
            Case "Depositor"
                wsFieldName = "{DepositDetails.DepositorID}"
            Case "Depositor Type"
                pFieldType = "Boolean"
                wsFieldName = "{DepositDetails.DepositorType}"
            Case "AP Transaction Date"
                ' "AP Transaction Date" reads the AP header, while the plain "Transaction Date"
                ' near the top reads TransactionTable.
                wsFieldName = "{APTransactionTable.TransactionDate}"
            Case "Check Date"
                wsFieldName = "{CheckDetails.CheckDate}"
            Case "Deposit Date"
                wsFieldName = "{Deposit.TransactionDate}"
            Case "Reference Number"
                ' "Reference Number" and "Referral Number" are separate TransactionTable columns,
                ' and only the full name tells them apart.
                wsFieldName = "{TransactionTable.ReferenceNum}"
            Case "Referral Number"
                wsFieldName = "{TransactionTable.RFNumber}"
            Case "PL Cash Account ID"
                ' The profit and loss names pair a cash table and an accrual table with the same
                ' three keys. With the project label "Job", "PL Cash Job ID" and "PL Accrual Job
                ' ID" return the matching column of each table.
                wsFieldName = "{ProfitAndLossCash.AccountID}"
            Case "PL Cash " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                wsFieldName = "{ProfitAndLossCash.ProjectID}"
            Case "PL Cash " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                wsFieldName = "{ProfitAndLossCash.EmployeeID}"
            Case "PL Accrual Account ID"
                wsFieldName = "{ProfitAndLossAccrual.AccountID}"
            Case "PL Accrual " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                wsFieldName = "{ProfitAndLossAccrual.ProjectID}"
            Case "PL Accrual " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                wsFieldName = "{ProfitAndLossAccrual.EmployeeID}"
            ' "Budget " here is literal text, not the budget label. The next case, "Budget_1 ",
            ' points the same project label at the by-employee comparison table.
            Case "Budget " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                wsFieldName = "{BudgetComparisonByActivity.ProjectID}"
            Case "Budget_1 " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                wsFieldName = "{BudgetComparisonByEmployee.ProjectID}"
            Case "Accrual Basis TE Date"
                ' Accrual-basis names read ProfitAndLossAccrual, and cash-basis names read
                ' ProfitAndLossCash. "Cash Basis Receipt Date" reads a TEDate column on the cash
                ' table.
                wsFieldName = "{ProfitAndLossAccrual.TEDate}"
            Case "Accrual Basis Invoice Date"
                wsFieldName = "{ProfitAndLossAccrual.InvoiceDate}"
            Case "Cash Basis Receipt Date"
                wsFieldName = "{ProfitAndLossCash.TEDate}"
            Case "Cash Basis Invoice Date"
                wsFieldName = "{ProfitAndLossCash.Invdate}"
            Case "Invoice/Payment Date"
                ' This value is a marker, not a {Table.Field} reference. It has no braces, so it
                ' cannot be used directly in a Crystal selection formula. A caller has to
                ' recognize this exact text and build the combined invoice and payment filter
                ' itself.
                wsFieldName = "INVOICE_PAYMENT_JOINT_FILTER"
            Case HttpContext.Current.Session("TECustomLabel") & " Approval Status"
                pFieldType = "Boolean"
                ' With the time-entry label "Timesheet", "Timesheet Approval Status" lands here.
                ' It is separate from "Timesheet Approved", which reads TEPosted.
                wsFieldName = "{TimeEntry.ApprovalStatus}"

            Case HttpContext.Current.Session("ELCustomLabel") & " Approval Status"
                pFieldType = "Boolean"
                wsFieldName = "{ExpenseLog.ApprovalStatus}"
            Case "Invoice Approval Status"
                pFieldType = "Boolean"
                wsFieldName = "{TransactionTable.ApprovalStatus}"
            Case HttpContext.Current.Session("VNDRCustonLabel") & " Bill Approval Status"
                pFieldType = "Boolean"
                wsFieldName = "{VendorBill.ApprovalStatus}"
            Case "QuickBooks Synced"
                wsFieldName = "{.QUICKBOOKS_SYNCED}"
            Case "Peachtree Synced"
                wsFieldName = "{.PEACHTREE_SYNCED}"
            Case "MYOB Synced"
                wsFieldName = "{.MYOB_SYNCED}"
            Case "To Do Status"
                wsFieldName = "{ToDoTable.Status}"
            Case "To Do Completed Date"
                wsFieldName = "{ToDoTable.DateCompleted}"
            Case HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " Detail " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the labels "PO" and "Job", "PO Detail Job ID" maps here.
                wsFieldName = "{PurchaseOrderDetail.ProjectID}"
            Case "Cash Basis Payment Date"
                ' "Cash Basis Payment Date" and "Cash Basis Receipt Date" read different columns
                ' of the same cash table.
                wsFieldName = "{ProfitAndLossCash.PayDate}"
            Case "Transaction Detail Date"
                wsFieldName = "{TransactionDetail.Date}"
            Case "Payment Reference"
                wsFieldName = "{Payment.PayRef}"
            ' Same two-level match as the other custom-field groups. Here the fixed prefix
            ' "Invoice " is followed by the invoice custom label, and the result maps to
            ' TransactionTable.Other1 to Other5.
            Case "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_1"), "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_2"), "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_3"), "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_4"), "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_5")
                Select Case pName
                    ' With invoice custom label 1 "Region", "Invoice Region" passes the outer list
                    ' and returns TransactionTable.Other1. A missing label builds "Invoice"
                    ' followed by a trailing space.
                    Case "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_1")
                        wsFieldName = "{TransactionTable.Other1}"
                    Case "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_2")
                        wsFieldName = "{TransactionTable.Other2}"
                    Case "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_3")
                        wsFieldName = "{TransactionTable.Other3}"
                    Case "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_4")
                        wsFieldName = "{TransactionTable.Other4}"
                    Case "Invoice " & HttpContext.Current.Session("gs_IR_CustLabel_5")
                        wsFieldName = "{TransactionTable.Other5}"
                End Select
            Case "PTO Approval Status"
                pFieldType = "Boolean"
                wsFieldName = "{PTORequests.ApprovalStatus}"
            ' Time-entry custom fields are listed as single cases rather than grouped. Each needs
            ' only its own line, and ordering among them follows the first-match rule above.
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_1")
                ' With the time-entry label "Timesheet" and custom label 1 "Phase", "Timesheet
                ' Phase" maps here. A custom label equal to an earlier fixed word, such as
                ' "Approved", would be taken by that earlier case instead.
                wsFieldName = "{TimeEntry.Other1}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_2")
                wsFieldName = "{TimeEntry.Other2}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_3")
                wsFieldName = "{TimeEntry.Other3}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_4")
                wsFieldName = "{TimeEntry.Other4}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_5")
                wsFieldName = "{TimeEntry.Other5}"
            Case HttpContext.Current.Session("TECustomLabel") & " " & HttpContext.Current.Session("gs_TimeEntry_CusLabels_6")
                wsFieldName = "{TimeEntry.Other6}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_1")
                ' If an expense log custom label were "Billable", the name would stop at the
                ' earlier expense log Billable case and never reach ExpenseLog.Other1.
                wsFieldName = "{ExpenseLog.Other1}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_2")
                wsFieldName = "{ExpenseLog.Other2}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_3")
                wsFieldName = "{ExpenseLog.Other3}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_4")
                wsFieldName = "{ExpenseLog.Other4}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_5")
                wsFieldName = "{ExpenseLog.Other5}"
            Case HttpContext.Current.Session("ELCustomLabel") & " " & HttpContext.Current.Session("gs_ExpenseLog_CusLabels_6")
                wsFieldName = "{ExpenseLog.Other6}"
            ' Unlike the other custom fields, time-expense custom fields use fixed names "Custom
            ' 1" to "Custom 6" and never read a session label.
            Case "Time Expense Custom 1"
                wsFieldName = "{TimeExpense.Other1}"
            Case "Time Expense Custom 2"
                wsFieldName = "{TimeExpense.Other2}"
            Case "Time Expense Custom 3"
                wsFieldName = "{TimeExpense.Other3}"
            Case "Time Expense Custom 4"
                wsFieldName = "{TimeExpense.Other4}"
            Case "Time Expense Custom 5"
                wsFieldName = "{TimeExpense.Other5}"
            Case "Time Expense Custom 6"
                wsFieldName = "{TimeExpense.Other6}"

            Case "Allocation " & HttpContext.Current.Session("gs_Project_CusLabels_0") & " ID"
                ' With the project label "Job", "Allocation Job ID" maps here. With the employee
                ' label "Staff", "Allocation Staff ID" maps to the next case.
                wsFieldName = "{EmployeeProjectData.ProjectID}"
            Case "Allocation " & HttpContext.Current.Session("gs_Employee_CusLabels_0") & " ID"
                wsFieldName = "{EmployeeProjectData.EmployeeID}"
            Case "Allocation Priority"
                pFieldType = "Boolean"
                wsFieldName = "{EmployeeProjectData.Priority}"
            Case "Cash Transaction Date"
                ' "Cash Transaction Date" reads TransactionDetailCash, while "Transaction Detail
                ' Date" reads TransactionDetail.
                wsFieldName = "{TransactionDetailCash.Date}"
            Case "PTO Request Date"
                ' The PTO dates come from PTORequests, and only the request date and start date
                ' have names here.
                wsFieldName = "{PTORequests.DateRequested}"
            Case "PTO Start Date"
                wsFieldName = "{PTORequests.StartDate}"
            Case "Transaction Summary Date"
                wsFieldName = "{TransactionSummary.TransactionDate}"
            Case "Balance Sheet Date"
                ' "Balance Sheet Date" reads the cash balance sheet table, and "Balance Sheet
                ' Transaction Date" reads the accrual one.
                wsFieldName = "{BalanceSheetCash.Date}"
            Case "Balance Sheet Transaction Date"
                wsFieldName = "{BalanceSheetAccrual.TransactionDate}"
            Case HttpContext.Current.Session("PurchaseOrder_CustomLabel") & " Date"
                ' With the purchase order label "PO", "PO Date" maps here. The expense log and
                ' time-entry date cases near the top also build "<label> Date", so an equal label
                ' there takes this name first.
                wsFieldName = "{PurchaseOrder.PODate}"
            Case "Class"
                wsFieldName = "{ClassList.ClassName}"
            Case "Time Expense Type"
                ' "Time Expense Type" reads the DataTbl column and leaves pFieldType untouched.
                wsFieldName = "{TimeExpense.DataTbl}"
            Case HttpContext.Current.Session("ELCustomLabel") & " Type"
                pFieldType = "Boolean"
                ' With both the expense log and expense labels set to "Expense", "Expense Type"
                ' returns ExpenseLog.ExpType from this case. The Expense.ExpType case after it is
                ' reached only when the labels differ.
                wsFieldName = "{ExpenseLog.ExpType}"
            Case HttpContext.Current.Session("EC_CustomLabel") & " Type"
                pFieldType = "Boolean"
                wsFieldName = "{Expense.ExpType}"
            Case "Time Expense Create Date"
                ' The create-date names read a CreatedOn column on TimeExpense, TimeEntry or
                ' ExpenseLog, depending on the prefix.
                wsFieldName = "{TimeExpense.CreatedOn}"
            Case HttpContext.Current.Session("TECustomLabel") & " Create Date"
                wsFieldName = "{TimeEntry.CreatedOn}"
            Case HttpContext.Current.Session("ELCustomLabel") & " Create Date"
                wsFieldName = "{ExpenseLog.CreatedOn}"
            Case HttpContext.Current.Session("Client_CustomLabel") & " Since"
                ' With the client label "Customer", "Customer Since" maps here.
                wsFieldName = "{Client.ClientSince}"
            Case "AP Statement Date"
                wsFieldName = "{Reconciliation.StatementDate}"
            Case "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " Name"
                wsFieldName = "{BudgetAccount.Name}"
            ' These names have no space in "StartDate" and "EndDate". The earlier budget account
            ' cases use a two-space "Start Date" and "End Date", so both spellings resolve to the
            ' same fields.
            Case "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " StartDate"
                wsFieldName = "{BudgetAccount.StartDate}"
            Case "Financial " & HttpContext.Current.Session("Budget_CustomLabel") & " EndDate"
                wsFieldName = "{BudgetAccount.EndDate}"
            Case "Tax Line"
                wsFieldName = "{AccountList.TaxLine}"
        End Select
        ' Returns the empty string from the top of the function when nothing matched. Otherwise it
        ' returns the field chosen by the first matching case.
        Return wsFieldName
    End Function

End Module
