Namespace Cylaza.Mediware.CAS.Core
    'Department issue: the master (issue) and each of its batch lines
    Public Class DepartmentIssueDto
        ''' <summary>
        ''' The master object fills these: SaveDepatmentIssue stores IM_NO, IMC_OUCODE, IMN_AMOUNT,
        ''' UserCode and MultiHospitalCode in the issue row under Ou_COde, and DeleteDepartmentIssue
        ''' finds the issue by Ou_COde and IM_NO.
        ''' </summary>
        Public Property IM_NO As String
        Public Property Imc_Slno As String
        Public Property IMC_OUCODE As String
        Public Property IMN_AMOUNT As Double
        Public Property IssueDate As Date
        Public Property Ou_COde As String
        Public Property UserCode As String
        Public Property MultiHospitalCode As String

        Public Property IT_CODE As String
        Public Property ITC_BATCHNO As String
        ''' <summary>
        ''' Must hold an integer, because the save converts it with CInt to find the batch row, both
        ''' for the stock update and for the line insert.
        ''' </summary>
        Public Property ITC_SLNO As String
        ''' <summary>
        ''' IDN_QTY packs and IDN_LOOSE units come off the batch when the issue is saved and go back
        ''' when it is removed.
        ''' </summary>
        Public Property IDN_QTY As Integer
        Public Property IDN_LOOSE As Integer
        Public Property IDN_AMOUNT As Double
        Public Property IDN_QOH As Double
        Public Property ITN_PRATE As Double
        Public Property ITN_MRP As Double
        Public Property ITN_ACTMRP As Double
        Public Property ITC_MRPTYPE As String
        Public Property ITC_PURTYPE As String
        Public Property ITD_EXPDATE As Date
        Public Property ITN_STRIP As Integer
        Public Property ITN_PACK As Double
        Public Property SU_CODE As String
        Public Property TX_CODE As String
        Public Property TXN_SLAPER As Double
        Public Property ITC_DOCNO As String
        Public Property ITC_DOCTYPE As String
        Public Property ITD_DOCDT As Date
        Public Property MCC_STOCKABLE As String
        Public Property MCC_BATCHRQD As String
    End Class
End Namespace
