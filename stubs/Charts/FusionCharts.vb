' Stand-in for the chart-embedding helper that PMS's schedule chart page calls unqualified
' (FusionCharts.RenderChart): it gives the HTML that embeds a chart, a <div> with the chart's id and
' size that names the chart file and the data URL and holds the chart's data (XML or JSON) as given,
' HTML-encoded. It draws nothing itself.
Imports System.Net

Public Class FusionCharts

    ' The <div> that embeds the chart ChartId of the chart file ChartUrl, Width by Height (a bare
    ' number is pixels), with its data from DataUrl or DataText. Debug and RegisterWithJS change
    ' nothing here.
    Public Shared Function RenderChart(ByVal ChartUrl As String, ByVal DataUrl As String, ByVal DataText As String, ByVal ChartId As String, ByVal Width As String, ByVal Height As String, ByVal Debug As Boolean, ByVal RegisterWithJS As Boolean) As String
        Return "<div id=""" & Attr(ChartId) & """ style=""width:" & Attr(Size(Width)) & ";height:" & Attr(Size(Height)) & """" &
            " data-chart=""" & Attr(ChartUrl) & """ data-url=""" & Attr(DataUrl) & """>" &
            WebUtility.HtmlEncode(If(DataText, "")) & "</div>"
    End Function

    Private Shared Function Size(ByVal Value As String) As String
        Dim Number As Double
        If Double.TryParse(Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) Then Return Value & "px"
        Return If(Value, "")
    End Function

    Private Shared Function Attr(ByVal Value As String) As String
        Return WebUtility.HtmlEncode(If(Value, ""))
    End Function

End Class
