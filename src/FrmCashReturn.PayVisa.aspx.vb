' Builds voucher-style rows from payment visa data and clears the FK_DetailNo and FK_VisaNo link
' columns of actPayVisa against the cash detail table cashDtl1, as part of the FrmCashReturn page.
' GetPayVisaDT2 composes one SQL text that unions first-level, second-level and adjustment visa
' rows, then limits them either to one cash batch through cashDtl1 or to one case and payment.
' LoadGrid2Data1 fills DataGrid2 for a batch and appends the keys of its flagged rows to the
' page-level objGrid2DT before BindGrid2Data redraws the grid. The two Clear methods run UPDATE
' statements through a SqlCommand that the caller must supply. The event handlers rebind DataGrid1
' or DataGrid2 from dropdowns, a button, a grid link and a scanned number, sharing tmpUserList,
' intDefYear, strModFlag and strCsmKind.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ToolsFun.MsDbFun
Imports MyDBTools
Imports DB.Cash.DAT

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns one row per visa line, with F_ voucher columns plus the key columns. When parCsmNo
    ''' is above zero, only rows joined to cashDtl1 for csmYear parAcmYear and csmNo parCsmNo are
    ''' returned, and parAcmNoPrv, parAcpPayYear and parAcpPayNo are not applied. When it is zero,
    ''' the rows are those of case parAcmNoPrv and payment parAcpPayYear/parAcpPayNo. The batch mode
    ''' also returns acvPlanCode, acvOutlayCode and F_DepanNo, so callers get a different column set
    ''' in each mode.
    ''' </summary>
    Public Function GetPayVisaDT2(parAcmYear As Int32, Optional parAcmNoPrv As Int32 = 0, Optional parAcvNo As Int32 = 0 _
                                  , Optional parAcmNo1 As Int32 = 0, Optional parAcvNo1 As Int32 = 0 _
                                  , Optional parAcmNo2 As Int32 = 0, Optional parAcvNo2 As Int32 = 0 _
                                  , Optional parAcpPayYear As Int32 = 0, Optional parAcpPayNo As Int32 = 0, Optional parAcvSubNo As Int32 = 0 _
                                  , Optional parAcpPayNoPrv As Int32 = 0, Optional parCsmNo As Int32 = 0 _
                                  , Optional parAcpProdVisaKind As String = Nothing, Optional parSqlCm As SqlCommand = Nothing _
                                  , Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing _
                                  ) As DataTable

        ' The SQL text is built line by line; numeric parameters go into it as literals, and the
        ' one string parameter has its quotes doubled near the end.
        Dim strSelect As New System.Text.StringBuilder
        With strSelect
            .AppendLine("")
            .AppendLine(" SELECT 0 As  PFK_VisaNo ")
            ' Rows without a stored detail number get one derived from the key: acvSubNo 3 and
            ' acpPayNo 7 give 3*100+7 = 307. F_OrderNo below uses the same expression, so both
            ' columns agree.
            .AppendLine("       , IsNull(PV.FK_DetailNo, PV.acvSubNo*100+PV.acpPayNo) As FK_DetailNo  ")
            .AppendLine("       , 1 As  F_VouKind  ")
            .AppendLine("       , BD.dptAliasNo as F_TopSubject ")
            ' Prepaid lines (acvPrePayFlag '1') use the '0-1154.1-' prefix and all others use
            ' '0-5.1.'; a null flag counts as not prepaid.
            .AppendLine("       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' Then '0-1154.1-' ")
            .AppendLine("       		Else")
            .AppendLine("                   '0-5.1.' --+  SUBSTRING(PV.acvPlanCode,5,30) ")
            .AppendLine("               End)")
            .AppendLine("               + SUBSTRING(acvPlanCode,5,2) +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')")
            .AppendLine("           As F_DetailSubject ")
            ' Plan codes starting with 'P-02' yield no other subject; every other plan code is
            ' passed through unchanged.
            .AppendLine("        , (Case When PV.acvPlanCode Like 'P-02%' Then Null Else PV.acvPlanCode End) As F_OtherSubject")
            .AppendLine("       , PV.acvMoney As F_ApplyMoney ")
            ' Formats the mark date as yyyy/MM/dd with zero padding, e.g. 3 July 2015 becomes
            ' '2015/07/03'.
            .AppendLine("       , (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  ")
            ' An unpassed payment (flag null or '0') reports a passed amount of 0 and, in
            ' F_PassDate, a blank date mask instead of the mark date. Any other flag value takes
            ' the full visa money and the mark date.
            .AppendLine("       , P.acpPassFlag As F_IsPass,(CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN 0 ELSE PV.acvMoney END) as F_PassMoney  ")
            .AppendLine("       , (CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN '    /  /  ' ELSE (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) END) as F_PassDate ")
            '//20141217 不知道115.83為何要 "R-"在加上
            .AppendLine("       , Left(ISNULL(PV.acvMemo,ISNULL(P.acpMemo,M.acmMemo)),120) as F_Memo  ")
            ' For main records of kind 'Trl1', the payee name is reversed, cut before the first
            ' underscore and reversed back, which gives the text after the last underscore:
            ' 'AB_12' becomes '21_BA', CHARINDEX finds 3, SUBSTRING(...,0,3) keeps '21', and
            ' reversing gives '12'. A name with no underscore yields an empty string, because
            ' CHARINDEX returns 0.
            .AppendLine("       , (CASE WHEN M.acmKidNum = 'Trl1'")
            .AppendLine("          Then REVERSE(SUBSTRING( ISNULL(REVERSE(M.acmPayName),''),0,CHARINDEX('_' ,ISNULL(REVERSE(M.acmPayName),''),0) ))")
            ' Other kinds take the most specific payee name available: actMain2 first, then
            ' actMain1, then actMain.
            .AppendLine("          Else ISNULL(M2.acmPayName,ISNULL(M1.acmPayName,M.acmPayName)) ")
            .AppendLine("          End) As F_Payee")
            ' 20150716 改抓向關人名稱時，抓不到厚生的相關人資訊，所以科目用40 (預付購料) 來判斷時， 人名改抓reverse...因為相關人_ 後面又接專帳帳號..所以先翻在切，再翻回來
            .AppendLine("       , Left(PV.acvBgtSourceCode, 1) As F_PaySource  ")
            .AppendLine("       , 0 As F_AdjustMoney, M.acmWorkUserNo As F_Worker  ")
            .AppendLine("       , IsNull(PV.FK_DetailNo, PV.acvSubNo * 100 + PV.acpPayNo) As F_OrderNo  ")
            ' F_PayStyle carries the raw prepay flag, null included, unlike the subject columns,
            ' which treat null as '0'.
            .AppendLine("       , acvPrePayFlag As F_PayStyle  ")
            ' Same rule as F_DetailSubject except the plain prefix ends in '5.1-' rather than
            ' '5.1.', so the earlier example gives '0-5.1-05.3-21'.
            .AppendLine("       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' Then '0-1154.1-' ")
            .AppendLine("       		Else")
            .AppendLine("                   '0-5.1-' --+  SUBSTRING(PV.acvPlanCode,5,30) ")
            .AppendLine("               End)")
            .AppendLine("               + SUBSTRING(acvPlanCode,5,2) +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')")
            .AppendLine("           As F_APaySubject ")
            '20150716改對照表(暫用1154.1)
            .AppendLine("       , PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 ")
            .AppendLine("       , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo ")
            ' Unit numbers are the department alias prefixed with 'U-'; the budget unit comes from
            ' the BD join and the work unit from WD.
            .AppendLine("       , 'U-' + BD.dptAliasNo As acmBgtUnitNo, 'U-'+ WD.dptAliasNo As acmWorkUnitNo ")
            ' In batch mode the word number is the batch number of the batch's cashMain1 header,
            ' not the case's own word number.
            If parCsmNo > 0 Then
                .AppendLine("       , (Select Top 1 csmBatchNo From cashMain1 CM1 Where CM1.csmYear=CD.csmYear And CM1.csmNo=CD.csmNo ) As acmWordNum ")
                .AppendLine("       -- ,(Select Top 1 '' + CO.cskKind + CO.cnOrderBatchNo From cashOrderNo CO")
                .AppendLine("       --                                                   Where CO.csmNo= CD.csmNo  AND CO.cnYear=CD.csmYear) As F_DepanNo")
                ' F_DepanNo maps cskKind '0' to '9', keeps '1' and '2', turns anything else into
                ' '3', and then appends cnOrderBatchNo. Only phase '1' rows are read, and TOP 1
                ' picks a single row when several match; e.g. kind '0' with batch '0012' gives
                ' '90012'.
                .AppendLine("  , (Select Top 1 Case   when CO.cskKind ='0' then '9'  when  CO.cskKind ='1'  then '1' when  CO.cskKind ='2'  then '2' else '3' end  + ''+ CO.cnOrderBatchNo From cashOrderNo CO Where CO.csmNo= CD.csmNo  AND CO.cnYear=CD.csmYear  and  CO.cnPhase='1') As F_DepanNo --20150720改(會計系統似乎不支援ABC，且原本的沒有指定cnPhase=1 有可能會撈到領用 ")
                .AppendLine(",acvPlanCode")
                .AppendLine(",acvOutlayCode")
            Else
                ' Outside batch mode the word number is the first non-empty value among
                ' acmTopWordNum, acmSourWordNum and acmWordNum, converted to int; NULLIF lets
                ' empty strings fall through to the next one.
                .AppendLine("       , CONVERT(int,IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum)) As acmWordNum ")
            End If
            .AppendLine("   From")
            .AppendLine("   (")
            ' The derived table PV unions three sources into one shape: DataKind 1 is actPayVisa
            ' rows, DataKind 2 is actPayVisa1 rows with their own money, and DataKind 3 is
            ' actPayVisa1 rows carrying acvAdjustMoney as acvMoney.
            .AppendLine("       Select ")
            .AppendLine("           PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2")
            ' First-level rows have no second-level key, so acpPayNo1 and acvSubNo1 are 0 and the
            ' level-1 exchange columns are Null. UNION ALL needs every branch to give the same
            ' columns in the same order.
            .AppendLine("           , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, 0 As acpPayNo1, 0 As acvSubNo1")
            .AppendLine("           , PV.acmNoPrv, PV.acpPayNoPrv")
            .AppendLine("           , PV.acvBgtDepCode")
            .AppendLine("           , PV.acvBgtSourceCode")
            .AppendLine("           , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode")
            .AppendLine("           , PV.acvMoney ")
            .AppendLine("           , PV.acvPrePayFlag")
            .AppendLine("           , PV.acvMemo")
            .AppendLine("           , PV.FK_DetailNo")
            .AppendLine("           , PV.acvExchNo, PV.acvExchMakeDate, PV.acvExchPassDate")
            .AppendLine("           , Null As acvExchNo1, Null As acvExchMakeDate1, Null As acvExchPassDate1")
            .AppendLine("           , Null As acvExchNoPrv")
            .AppendLine("           , P.acpProdVisaKind")
            .AppendLine("           , 1 As DataKind")
            .AppendLine("       FROM actPayVisa PV")
            ' The payment is matched on acmNoPrv when it is set, otherwise on acmNo; the outer
            ' joins and the case filter use the same rule.
            .AppendLine("           Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo ")
            .AppendLine("   Union All")
            .AppendLine("       Select ")
            .AppendLine("           PV1.acmYear, PV1.acmNo, PV1.acvNo, PV1.acmNo1, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2")
            .AppendLine("           , PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1")
            .AppendLine("           , PV1.acmNoPrv, PV1.acpPayNoPrv")
            ' Second-level rows inherit the budget department, source, outlay year, plan code and
            ' outlay code from the matching first-level actPayVisa row wherever their own value is
            ' null.
            .AppendLine("           , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode")
            .AppendLine("           , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode")
            .AppendLine("           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear")
            .AppendLine("           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode")
            .AppendLine("           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode")
            .AppendLine("           , PV1.acvMoney ")
            .AppendLine("           , PV1.acvPrePayFlag")
            .AppendLine("           , PV1.acvMemo")
            .AppendLine("           , PV1.FK_DetailNo")
            .AppendLine("           , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate")
            .AppendLine("           , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1")
            ' acvExchNoPrv exposes the first-level exchange number next to the second-level ones.
            .AppendLine("           , PV.acvExchNo As acvExchNoPrv")
            .AppendLine("           , P1.acpProdVisaKind")
            .AppendLine("           , 2 As DataKind")
            .AppendLine("       FROM actPayVisa1 PV1")
            ' Second-level payments are matched in actPay1 on the extra acpPayNo1 key as well as
            ' the payment key.
            .AppendLine("       Join actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) ")
            .AppendLine("       	And P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo")
            .AppendLine("       	And P1.acpPayNo1= PV1.acpPayNo1 ")
            ' As a left join, this keeps a second-level row that has no first-level match; its
            ' inherited columns then keep its own values or stay null.
            .AppendLine("       	Left Join actPayVisa PV On PV1.acmYear= PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo")
            .AppendLine("       	And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1")
            .AppendLine("       	And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2")
            .AppendLine("       	And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo")
            .AppendLine("       	And IsNull(PV1.acvMoney, 0) <>0")
            .AppendLine("   Union All")
            .AppendLine("       Select ")
            .AppendLine("           PV1.acmYear, PV1.acmNo, PV1.acvNo, PV1.acmNo1, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2")
            .AppendLine("           , PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1")
            .AppendLine("           , PV1.acmNoPrv, PV1.acpPayNoPrv")
            .AppendLine("           , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode")
            .AppendLine("           , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode")
            .AppendLine("           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear")
            .AppendLine("           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode")
            .AppendLine("           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode")
            ' Adjustment rows reuse the acvMoney column name, so the outer query treats them like
            ' any other amount.
            .AppendLine("           , PV1.acvAdjustMoney As acvMoney ")
            .AppendLine("           , PV1.acvPrePayFlag")
            .AppendLine("           , PV1.acvMemo")
            .AppendLine("           , PV1.FK_DetailNo")
            .AppendLine("           , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate")
            .AppendLine("           , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1")
            .AppendLine("           , PV.acvExchNo As acvExchNoPrv")
            .AppendLine("           , P1.acpProdVisaKind")
            .AppendLine("           , 3 As DataKind")
            .AppendLine("       FROM actPayVisa1 PV1")
            .AppendLine("            Join actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) ")
            .AppendLine("            And P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo")
            .AppendLine("            And P1.acpPayNo1= PV1.acpPayNo1 ")
            .AppendLine("            Left Join actPayVisa PV On PV1.acmYear= PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo")
            .AppendLine("            And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1")
            .AppendLine("            And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2")
            .AppendLine("            And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo")
            .AppendLine("            And IsNull(PV1.acvAdjustMoney, 0) <>0	")
            .AppendLine("       ) PV")
            If parCsmNo > 0 Then '如果有跑出TBList? 表示有先前已登入列帳內容
                '針對看帳購料(CashMain)的案件
                .AppendLine("        Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo ")
                .AppendLine("                                 And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  ")
                .AppendLine("                                 And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo ")
                ' Batch mode: this inner join keeps only lines whose ten-column visa key is
                ' recorded in cashDtl1, and parAcmYear doubles as the batch year csmYear.
                .AppendLine("                                 And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo)
            End If
            ' actPay P is joined again outside the union, so the mark date, pass flag and product
            ' visa kind come from the first-level payment for every DataKind.
            .AppendLine("                      Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo ")
            .AppendLine("                     Join actMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)  ")
            ' actMain1 and actMain2 are optional levels; missing rows leave their payee names
            ' null, so the payee falls back to actMain.
            .AppendLine("                     Left Join actMain1 M1 ON M1.acmYear=PV.acmYear AND M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=PV.acmNo1 ")
            .AppendLine("                     Left Join actMain2 M2 ON M2.acmYear=PV.acmYear AND M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo ) AND M2.acmNo1=PV.acmNo1 AND M2.acmNo2=PV.acmNo2 ")
            ' The budget department resolves to the visa's department, else the main budget unit,
            ' else the main work unit.
            .AppendLine("                     Left Join codDepartName BD On BD.dptCode=IsNull(PV.acvBgtDepCode, ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo))")
            .AppendLine("                     Left Join codDepartName WD On WD.dptCode= M.acmWorkUnitNo")
            ' 1=1 lets every optional condition that follows start with And.
            .AppendLine("             Where 1=1 ")
            If parCsmNo = 0 Then
                .AppendLine("       And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv)
                .AppendLine("         And PV.acpPayYear=" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo)
            End If
            ' VB compares a String with Nothing as an empty string, so both Nothing and "" skip
            ' this filter.
            If parAcpProdVisaKind <> Nothing Then
                ' A null product visa kind counts as '0'; quotes in the value are doubled so it
                ' stays one SQL literal.
                .AppendLine(" And IsNull(P.acpProdVisaKind,'0') = '" & Replace(parAcpProdVisaKind, "'", "''") & "'")
            End If
        End With

        ' The query runs through DBSQLTool.GetDBTable with the caller's connection and transaction
        ' passed along.
        Return DBSQLTool.GetDBTable(strSelect.ToString, Nothing, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' Clears FK_DetailNo and FK_VisaNo on every actPayVisa row whose ten-column key appears in
    ''' cashDtl1 under batch parAcmYear/parCsmNo. parSqlCm is dereferenced, so callers must pass a
    ''' command even though it is declared Optional.
    ''' </summary>
    Private Sub ClearDetailNoInPayVisa(parAcmYear As Integer, parCsmNo As Integer,
                                       Optional ByRef parSqlCm As SqlCommand = Nothing,
                                       Optional ByRef parTrans As SqlTransaction = Nothing,
                                       Optional parCn As SqlConnection = Nothing)
        Dim strExec As String
        strExec = " Update actPayVisa Set FK_DetailNo = NULL , FK_VisaNo = NULL"
        strExec = strExec & " From cashDtl1 CD1 Join actPayVisa PV On PV.acmYear=CD1.acmYear And PV.acmNo=CD1.acmNo And PV.acvNo=CD1.acvNo 
               And PV.acmNo1=CD1.acmNo1 And PV.acvNo1=CD1.acvNo1 And PV.acmNo2=CD1.acmNo2 And PV.acvNo2=CD1.acvNo2 
               And PV.acpPayYear =CD1.acpPayYear And PV.acpPayNo=CD1.acpPayNo And PV.acvSubNo=CD1.acvSubNo 
       Where CD1.csmYear=" & parAcmYear & " And csmNo=" & parCsmNo
        ' Only the command text is replaced here; parCn and parTrans are handed to GetDbExec
        ' together with the command.
        parSqlCm.CommandText = strExec
        GetDbExec(parSqlCm, parCn, parTrans, -1)
    End Sub

    ''' <summary>
    ''' strCsmKind decides the source: kind "1" reads cashDtl1 through GetCashDtlDT, and any other
    ''' kind uses GetCashDtl1DT. The table is bound to DataGrid2, the keys of its rows flagged
    ''' OrderFlag '1' are appended to objGrid2DT, and BindGrid2Data runs last so it sees those keys.
    ''' </summary>
    Private Sub LoadGrid2Data1(parCsmYear As Int32, parCsmNo As Int32, Optional parStatus As String = "1")
        '當不是點選檢視、不是從看帳、不是外出認購出發來此頁時==>顯示暫存檔資料

        Dim objTmpDT As DataTable
        Select Case strCsmKind
            Case "1"
                objTmpDT = ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl1", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, "0", Nothing, Nothing, False, Nothing)
            Case Else
                objTmpDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus, "1", Nothing, Nothing, Nothing, "2", Nothing, "1", "0", Nothing, False, Nothing, False, Nothing, Nothing, Nothing, "1")
        End Select
        DataGrid2.DataSource = objTmpDT
        DataGrid2.DataBind()


        '－－－－配合程式修改,將列帳金額隱藏欄位加入到grid中,於回更新排序中,再更新回來－－－－
        '當枝出資料與目前指標相同時，於CashDtl1上加記號－－20151218 改正式機後 目前指標都抓不到資料問題，先把條件暫拉掉，正常收回來再改
        Dim intRow As Integer
        ' From here on the view holds only rows flagged OrderFlag '1', so the copy loop below
        ' moves only those keys.
        objTmpDT.DefaultView.RowFilter = " OrderFlag='1' "
        If objGrid2DT.Rows.Count > 0 Then
            For intRow = 0 To objGrid2DT.Rows.Count - 1
                If objTmpDT.DefaultView.RowFilter = " acmYear=" & objGrid2DT.Rows(intRow)("acmYear") & "" &
                                                    " and acmNo=" & objGrid2DT.Rows(intRow)("acmNo") & "" &
                                                    " And acvNo=" & objGrid2DT.Rows(intRow)("acvNo") & "" &
                                                    " And acmNo1=" & objGrid2DT.Rows(intRow)("acmNo1") & "" &
                                                    " And acvNo1=" & objGrid2DT.Rows(intRow)("acvNo1") & "" &
                                                    " And acmNo2=" & objGrid2DT.Rows(intRow)("acmNo2") & "" &
                                                    " And acvNo2=" & objGrid2DT.Rows(intRow)("acvNo2") & "" &
                                                    " And acpPayYear=" & objGrid2DT.Rows(intRow)("acpPayYear") & "" &
                                                    " And acpPayNo=" & objGrid2DT.Rows(intRow)("acpPayNo") & "" &
                                                    " And acvSubNo=" & objGrid2DT.Rows(intRow)("acvSubNo") & "" &
                                                    " And acpPayNo1=" & objGrid2DT.Rows(intRow)("acpPayNo1") & "" &
                                                    " And acvSubNo1=" & objGrid2DT.Rows(intRow)("acvSubNo1") & "" Then

                    objTmpDT.DefaultView.Item(0).Item("OrderFlag") = "1"
                End If
            Next '－－－－配合程式修改,將列帳金額隱藏欄位加入到grid中,於回更新排序中,再更新回來－－－－

        End If '－－－－配合程式修改,將列帳金額隱藏欄位加入到grid中,於回更新排序中,再更新回來－－－－
        '把已選的key值移到objGrid2DT
        For i As Integer = 0 To objTmpDT.DefaultView.Count - 1
            Dim objTmpRow As DataRow
            objTmpRow = objGrid2DT.NewRow()
            ' Each key is turned into a string with & "", so a DBNull key becomes an empty string.
            ' Rows are appended, so earlier contents of objGrid2DT stay.
            objTmpRow.Item("acmYear") = objTmpDT.DefaultView.Item(i).Item("acmYear") & ""
            objTmpRow.Item("acmNo") = objTmpDT.DefaultView.Item(i).Item("acmNo") & ""
            objTmpRow.Item("acvNo") = objTmpDT.DefaultView.Item(i).Item("acvNo") & ""
            objTmpRow.Item("acmNo1") = objTmpDT.DefaultView.Item(i).Item("acmNo1") & ""
            objTmpRow.Item("acvNo1") = objTmpDT.DefaultView.Item(i).Item("acvNo1") & ""
            objTmpRow.Item("acmNo2") = objTmpDT.DefaultView.Item(i).Item("acmNo2") & ""
            objTmpRow.Item("acvNo2") = objTmpDT.DefaultView.Item(i).Item("acvNo2") & ""
            objTmpRow.Item("acpPayYear") = objTmpDT.DefaultView.Item(i).Item("acpPayYear") & ""
            objTmpRow.Item("acpPayNo") = objTmpDT.DefaultView.Item(i).Item("acpPayNo") & ""
            objTmpRow.Item("acvSubNo") = objTmpDT.DefaultView.Item(i).Item("acvSubNo") & ""
            objTmpRow.Item("acpPayNo1") = objTmpDT.DefaultView.Item(i).Item("acpPayNo1") & ""
            objTmpRow.Item("acvSubNo1") = objTmpDT.DefaultView.Item(i).Item("acvSubNo1") & ""
            objGrid2DT.Rows.Add(objTmpRow)
        Next

        BindGrid2Data()
    End Sub

    ''' <summary>
    ''' For every actPayVisa row tied to parVisaNo, clears both link columns unless the row's key
    ''' still appears in cashDtl1 for this batch, so only lines no longer in the batch lose their
    ''' links. As with ClearDetailNoInPayVisa, parSqlCm must not be Nothing.
    ''' </summary>
    Private Sub ClearVisaNoNotThisCsmNo(
                        parAcmYear As Integer, parCsmNo As Integer, parVisaNo As Integer,
                        Optional ByVal parSqlCm As SqlCommand = Nothing,
                        Optional ByVal parSqlCn As SqlConnection = Nothing,
                        Optional ByVal parSqlTrans As SqlTransaction = Nothing
                        )
        Dim strExec As String
        strExec = " Update actPayVisa Set FK_VisaNo=Null, FK_DetailNo= Null 
               From actPayVisa PV  Where FK_VisaNo=" & parVisaNo & "
                   And Not Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo & "
                                       And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                                       And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                                       And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                                       And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
                                   ) 
"
        parSqlCm.CommandText = strExec
        GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)
    End Sub


    Private Sub DDLSortDep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortDep.SelectedIndexChanged
        ' Changing the department reloads DataGrid1 for all categories in tmpUserList. The page
        ' index then returns to 0 and the selection is cleared, so an old index cannot point into
        ' the new list.
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpUserList)      '重新選擇人 頁數初始化
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub btnDetailPass_Click(sender As Object, e As EventArgs) Handles btnDetailPass.Click
        ' The flag lives in ViewState, so it survives later postbacks of this page.
        Me.ViewState("DetailPass") = True
        DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            ' The selected index must fall inside the current page's items; no selection (-1) and
            ' an empty grid both show the same prompt.
            If DataGrid1.SelectedIndex < 0 Or
                    DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                ' Cell 2 of the selected row supplies, as text, the number passed as the second
                ' argument.
                LoadGrid2Data(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, 1, strModFlag, ddl_cashRoster.SelectedIndex, True)
                Me.ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
                SetGrid2ColoumnsDisable()
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub


    Private Sub DDLSortMonth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortMonth.SelectedIndexChanged

        ' Same reload and reset as the department filter, so paging starts over for the new month.
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpUserList)
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Protected Sub BtnSetCode_Click(sender As Object, e As EventArgs)
        Dim intRowIndex As Integer
        Dim lbd As LinkButton
        Dim acmWordNum As String
        ' The row index travels in the sender's CssClass, read late-bound and converted to
        ' Integer. The word number comes from the tooltip of that row's LBdgAcmWordNum link and is
        ' passed in the query string to FrmProdPay.aspx.
        intRowIndex = CType(sender.cssclass, Integer)
        lbd = DataGrid2.Items(intRowIndex).FindControl("LBdgAcmWordNum")
        acmWordNum = lbd.ToolTip
        Response.Redirect("../UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=" & acmWordNum)
        Exit Sub
    End Sub


    Private Sub ddl_Sort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_Sort.SelectedIndexChanged
        Dim strCsCode As String = ""
        ' An empty choice means all the user's categories, held in tmpUserList.
        If ddl_Sort.SelectedValue = "" Then
            strCsCode = tmpUserList
        Else
            strCsCode = ddl_Sort.SelectedValue
        End If
        ' A chosen category replaces tmpUserList for this reload only; tmpUserList itself is
        ' unchanged.
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, strCsCode)
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub ddl_cashRoster_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_cashRoster.SelectedIndexChanged
        ' A roster change reloads grid 2 for the chosen roster, with 0 and 2 as its second and
        ' third arguments. The count and money totals are then reset to "0".
        LoadGrid2Data(intDefYear, 0, 2, strModFlag, ddl_cashRoster.SelectedValue, False)
        TBCsmCnt.Text = "0"
        TBCsmMoney.Text = "0"
    End Sub

    Private Sub ddl_SortList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_SortList.SelectedIndexChanged
        ' Changing the category list only refreshes the roster dropdown; both grids are left as
        ' they are.
        BindDDLRosterData()
    End Sub

    Protected Sub txt_acmWordNum_TextChanged(sender As Object, e As EventArgs) Handles txt_acmWordNum.TextChanged
        ' FromScanFlag is set before the lookup, so it stays True even when the number is unknown.
        FromScanFlag = True
        ' The scanned number is the Session key of a DataTable stored earlier; an unknown number
        ' yields Nothing and leaves the grid as it is.
        Dim tblTmp As DataTable = CType(Session(txt_acmWordNum.Text), DataTable)
        If tblTmp Is Nothing Then Exit Sub
        ' The scanned table is merged into grid 2 first, and only then are the totals summed, so
        ' they include the merged rows.
        SaveDataGrid2_ScanDT(tblTmp)
        SumDataGrid2Data()
    End Sub


End Class
