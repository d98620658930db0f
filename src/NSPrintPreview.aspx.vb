Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI

Partial Class NS_NSPrintPreview
    Inherits System.Web.UI.Page

    Protected WithEvents lblid As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblPatient As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAge As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblSex As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgPrint As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents grdList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oGenFunc As New GenFunction
        ' Reports are built only on the first request. Postbacks keep what the controls already
        ' hold.
        If Not IsPostBack Then
            ' This runs before any report is loaded.
            oGenFunc.CheckSession()
            ' The value is upper-cased, so any casing of the page name matches. A request without
            ' a Page value has nothing to upper-case and fails before any report loads. A name
            ' that matches no case renders no report.
            Select Case Request("Page").ToUpper
                Case "INTAKEOUTTAKEPREVIEW"
                    LoadIntakeOutTake()
                Case "BLOODSUGARCHART"
                    LoadBloodSugarChart()
                Case "INCIDENTREPORT"
                    Dim SLNO As String = Request("slno")
                    LoadUnusualIncidentReport(Request("slno"))
                Case "MICROBIOLOGY"
                    LoadMicrobiologyRequests()
                Case "HISTOPATHOLOGY"
                    LoadHistopathologyRequests()
                Case "IVPARTICULATEREPORT"
                    Dim IpnSlno As String = Request("IpnSlno")
                    IVparticulateReport(IpnSlno)
                Case "BLOODTRANSFUSMONPREVIEW"
                    LoadBloodTransFusMonitoring(Request("PT_NO"), Request("IP_NO"), Request("DoCode"), Request("BAGNO"))
                Case "BEDSCORESPREVIEW"
                    LoadBedSoreEntryForm(Request("PT_NO"), Request("IP_NO"), Request("DoCode"), Request("SlNo"))
                Case "SURGICALSITEINFECTION"
                    LoadSurgicalSiteInfection(Request("PT_NO"), Request("IP_NO"), Request("DoCode"), Request("ReqNo"))
                Case "UTIFORMENTRY"
                    LoadUTIEntry(Request("PT_NO"), Request("IP_NO"), Request("DoCode"), Request("ReqNo"))
                Case "MEDICINEREFUNDREPORT"
                    ' This report reads the admission number from "ipno", not "IP_NO".
                    LoadMedRefundDetails(Request("PT_NO"), Request("ipno"), Request("DoCode"), Request("ReqNo"))
                Case "CLABSIFORMPREVIEW"
                    LoadClabsiForm(Request("PT_NO"), Request("IP_NO"), Request("DoCode"), Request("SlNo"))
                ' This uses a different loader from INCIDENTREPORT, although both read "slno".
                Case "INCIDENTREPORTPRINT"
                    LoadIncidentReport(Request("slno"))
                Case "ROUTECAUSE"
                    LoadRootCauseAnalysisReport(Request("slno"))
                Case "MEWSCHART"
                    Dim oBLLMewsChart As New MewsChartBLL
                    Dim MewsChartConfig As String
                    Dim oGenFuncs As New GenFunction
                    Dim MewsScoreConfig As String
                    MewsChartConfig = oBLLMewsChart.CheckMewsChartConfig()
                    MewsScoreConfig = oBLLMewsChart.CheckMewsScoreConfig("")
                    ' The chart loads only when the check returns exactly "True". The match is
                    ' case-sensitive, so any other value shows the configuration warning instead.
                    If MewsChartConfig = "True" Then
                        MewsChart()
                    Else
                        oGenFuncs.RunScript(Me, "ShowError('Warning','Please Configure MEWS Master Data To View Mews Chart');", True)
                    End If
                Case "LINESANDTUBESCARE"
                    LoadLinesAndTubesCare()
            End Select
        End If

    End Sub
End Class
