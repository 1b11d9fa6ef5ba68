' Central table of shared constants: enums for URL actions, modules, module identifiers and
' voucher types, plus path fragments, error message text and numeric report, export and alert
' codes. Callers combine these values by concatenation or compare them with stored codes, so
' changing any value changes what those callers build or match.
Imports Microsoft.VisualBasic

''' <summary>
''' undefined comes first and so takes the value 0, which makes it the default of any URLAction
''' variable that has not been assigned.
''' </summary>
Public Enum URLAction
    undefined
    view
    create
    update
    delete
    list
End Enum
Public Class Constants
    ''' <summary>
    ''' No values are assigned here, so members number from 0 in order: AdminTool is 0 and
    ''' DigitalMarketing is 15.
    ''' </summary>
    Public Enum MODULE_LIST
        AdminTool
        Accounts
        Engineering
        Purchase
        Site
        Contracting
        HR
        Sales
        Marketing
        LandandLegal
        Leasing
        PropertyManagementSystem
        TenderManagement
        Workflow
        Dashboard
        DigitalMarketing
    End Enum

    ''' <summary>
    ''' Values are explicit and not contiguous: 118 and 121 to 123 have no member, so converting
    ''' those numbers gives an unnamed value.
    ''' </summary>
    Public Enum ModuleIdentity
        Admin_Tool = 101
        Accounts = 102
        Engineering = 103
        Purchase = 104
        Site = 105
        Contracting = 106
        HR = 107
        Sales = 108
        Marketing = 109
        Land_and_Legal = 110
        Leasing = 111
        Property_Management_System = 112
        Tender_Management = 113
        Workflow = 114
        Dashboard = 115
        Digital_Marketing = 116
        Logistic = 117
        MIS = 119
        PlantMachinery = 120
        EmployeePortal = 124
    End Enum

    ''' <summary>
    ''' Members without a value continue from the previous one: CashReceipt 1 through Receipt 10,
    ''' Memo reset to 0, then DebitNote 11 and CreditNote 12, so inserting a member shifts every
    ''' implicit value after it.
    ''' </summary>
    Public Enum enmVoucherType
        CashReceipt = 1
        CashPayment
        BankReciept
        BankPayment
        Contra
        JV
        Purchase
        Sales
        Expences
        Receipt
        Memo = 0
        DebitNote = 11
        CreditNote
    End Enum

    ''' <summary>
    ''' Each path ends in a backslash so a file name can be appended directly; for example,
    ''' CompanyImageLogofile &amp; ImageFile gives "Images\login-logo.PNG".
    ''' </summary>
    Public Const ReportPath = "Reports\"
    Public Const XMLReportPath = "XML\"
    Public Const RootReportPath = "Highrise_Report\"

    Public Const errmsg_LOGIN_ERROR As String = "Invalid username/password."

    ''' <summary>
    ''' Holds HTML markup, with doubled quotes as the VB escape for the style attribute, so it is
    ''' meant to be written into a page rather than shown as plain text.
    ''' </summary>
    Public Const errmsg_ErrorInErrorHandler As String = "<h1 style=""font-family: Arial, Helvetica, sans-serif; font-size: 14px; font-weight: bold; color: #FF0000"">Error in Application</h1> "

    Public Const errmsg_ErrorInErrorHandlingService As String = "Error in Error Handling Service"
    Public Const ZERO As Integer = 0


    Public Const CompanyImageLogofile As String = "Images\"
    Public Const ImageFile As String = "login-logo.PNG"

    Public Const RPT_ACCOUNTS_CASHBOOK = 79
    Public Const RPT_ACCOUNTS_BANKBOOK = 80
    Public Const RPT_ACCOUNTS_BankReceipts = 81
    Public Const RPT_ACCOUNTS_BankPayments = 82

    Public Const RPT_ACCOUNTS_LEDGER_DB = 90
    Public Const RPT_ACCOUNTS_LEDGER_CR = 91
    Public Const RPT_ACCOUNTS_LEDGER_GN = 92

    Public Const RPT_ACCOUNTS_TB_DB = 102
    Public Const RPT_ACCOUNTS_TB_CR = 103
    Public Const RPT_ACCOUNTS_TB_GN = 104

    Public Const RPT_ACCOUNTS_Balancesheet = 98
    Public Const RPT_ACCOUNTS_PL = 99
    Public Const RPT_ACCOUNTS_TB = 100
    Public Const RPT_ACCOUNTS_Budget = 105
    Public Const RPT_ACCOUNTS_incomeexpense = 106
    Public Const RPT_ACCOUNTS_Catgory = 130

    Public Const TallyExprt_CostCentre = 1
    Public Const TallyExprt_LedgerGroup = 2
    Public Const TallyExprt_Ledger = 3
    Public Const TallyExprt_Voucher = 4
    Public Const TallyExprt_BankAllocationDetails = 5
    Public Const TallyExprt_BillbyBill = 6

    Public Const RPT_ACCOUNTS_CASHFLOW = 101
    Public Const RPT_ACCOUNTS_BANKFLOW = 10

    Public Const RPT_Register_Purcahse = 83
    Public Const RPT_Register_Sales = 84
    Public Const RPT_Register_Journal = 85
    Public Const RPT_Register_Expenses = 86
    Public Const RPT_Register_DebitNote = 87
    Public Const RPT_Register_CreditNote = 88
    Public Const RPT_Register_DayBook = 89
    Public Const RPT_Register_Memo = 125

    Public Const Alert_PopUp = 3

    Public Const RPT_ACCOUNTS_LEDGER_ALL = 13

    Public Const Rpt_Oustanding_WIthoutAgging = 94
    Public Const Rpt_Oustanding_Agging = 95
    Public Const Rpt_Advance_Agging = 96
    Public Const Rpt_Oustanding_AdvanceAgging = 96
    Public Const Rpt_Oustanding_bilPayment = 97

    ''' <summary>
    ''' Stored as the String "13", unlike the numeric codes around it, so a comparison with an
    ''' Integer needs a conversion.
    ''' </summary>
    Public Const ChequeBonus_Event = "13"
    Public Const Rpt_InternalAudit = 127
    Public Const Rpt_ExternalAudit = 126
    Public Const Rpt_CostCentreWiseBalanceSheet = 128
    Public Const Rpt_Vouchers = 129

End Class
