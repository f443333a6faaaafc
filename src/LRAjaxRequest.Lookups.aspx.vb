' Answers lab-requisition lookup requests by querying LabResultBLL for cultures, specimen types,
' anatomical sites or isolations that match typed text, and writes each result set straight to the
' response as an HTML unordered list. Each entry is a link whose script call (InsertCulture,
' InsertSpecimenTypes, InsertAnatomicalSite or InsertIsolation) passes the row's code and
' description back to the page. Each entry's visible label comes from HighlightMatch, which marks
' the search text in red. An empty result gives a single red "No Data Found" item. An exception
' while querying or building is logged through GenFunction, and because writing is the last step,
' no list is sent. The specimen-type lookup reads the HoCode session value, so the page requires
' session state.
Imports Cylaza.Sysatro.CAS.Domain


Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
#Region "Lab Requisition"
    Private Sub LR_Culture(Optional ByVal Searchval As String = "")
        Dim labResultBLL As LabResultBLL = New LabResultBLL
        Dim dtMain As New DataTable
        Dim sbRcollectinfo As New Text.StringBuilder
        Try
            ' The search value goes to the query unchanged, so the default empty string is passed
            ' as is.
            dtMain = labResultBLL.GetCulture(Searchval)
            If dtMain.Rows.Count > 0 Then
                sbRcollectinfo.AppendLine("<Ul>")
                For Each drow As DataRow In dtMain.Rows
                    ' Periods and apostrophes in the description are backslash-escaped to fit
                    ' inside the single-quoted script argument, and the code is URL-encoded. The
                    ' label uses the unescaped description.
                    sbRcollectinfo.AppendLine("<li><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertCulture('" & drow("GRC_DESC").Replace(".", "\.").Replace("'", "\'") & "','" & Server.UrlEncode(drow("GR_CODE")) & "');" & """" & ">" & HighlightMatch(drow("GRC_DESC").ToString(), Searchval) & "</a></li>")
                Next
                sbRcollectinfo.AppendLine("</Ul>")
            Else
                sbRcollectinfo.AppendLine("<Ul>")
                sbRcollectinfo.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sbRcollectinfo.AppendLine("</Ul>")
            End If
            Response.Write(sbRcollectinfo.ToString())
        Catch loExp As Exception
            Dim loLogFile As New GenFunction
            loLogFile.AddToLogFile("LRAjaxRequest LR_Culture Method :" & loExp.Message, Nothing, "", "")
        End Try

    End Sub

    Private Sub LR_SpecimenTypes(Optional ByVal sWord As String = "", Optional ByVal SMCODE As String = "")
        Dim DtSTList As New DataTable
        Dim sbSTList As New Text.StringBuilder
        sbSTList.Append("")

        Try
            Dim oLRBLL As New LabResultBLL
            ' The word is upper-cased only for the query. Highlighting below uses the original
            ' word, and it still matches because HighlightMatch ignores case.
            DtSTList = oLRBLL.GetSpecimenTypes(UCase(sWord), Session("HoCode").ToString, SMCODE)

            ' The list is opened before the row check, so both branches share the closing tag
            ' written after them.
            sbSTList.AppendLine("<Ul>")
            If DtSTList.Rows.Count > 0 Then
                For Each drow As DataRow In DtSTList.Rows
                    sbSTList.AppendLine("<li><a href=" + """" + "javascript:InsertSpecimenTypes('" + drow("ST_CODE").ToString.Trim() + "','" + drow("STC_DESC").ToString.Trim().Replace("'", "\'") + "');" + """" + ">" + HighlightMatch(drow("STC_DESC").ToString(), sWord) + "</a></li>")

                Next

            Else
                sbSTList.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If

            sbSTList.AppendLine("</Ul>")
            Response.Write(sbSTList.ToString())
        Catch ex As Exception
            Dim loLogFile As New GenFunction
            loLogFile.AddToLogFile("LR_SampleTypes Method :" & ex.Message, Nothing, "", "")
        End Try

    End Sub


    Private Sub LR_AnatomicalSite(Optional ByVal sFilter As String = "")
        Dim DtAgc As New DataTable
        Dim sbStList As New Text.StringBuilder
        sbStList.Append("")

        Try
            Dim oLRBLL As New LabResultBLL
            ' The fixed "AS" argument selects which agent rows GetMicroAgents returns, and the
            ' filter is upper-cased for the query.
            DtAgc = oLRBLL.GetMicroAgents("AS", UCase(sFilter))
            sbStList.AppendLine("<Ul>")
            If DtAgc.Rows.Count > 0 Then
                For Each drow As DataRow In DtAgc.Rows

                    ' The code is URL-encoded and then has apostrophes escaped. The description
                    ' also escapes double quotes, because the href attribute is itself delimited
                    ' by double quotes.
                    sbStList.AppendLine("<li><a href=""javascript:InsertAnatomicalSite('" + Server.UrlEncode(drow("MA_CODE")).ToString().Trim().Replace("'", "\'") + "','" + drow("MAC_DESC").ToString().Trim().Replace("""", "\""").Replace("'", "\'") + "');" + """" + ">" + HighlightMatch(drow("MAC_DESC").ToString(), sFilter) + "</a></li>")

                Next

            Else
                sbStList.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If

            sbStList.AppendLine("</Ul>")
            Response.Write(sbStList.ToString())
        Catch ex As Exception
            Dim loLogFile As New GenFunction
            loLogFile.AddToLogFile("LRajax request LR_AnatomicalSite Method :" & ex.Message, Nothing, "", "")
        End Try

    End Sub

    Private Sub LR_Isolation(Optional ByVal Searchval As String = "")
        Dim labResultBLL As LabResultBLL = New LabResultBLL
        Dim dtMain As New DataTable
        Dim sbRcollectinfo As New Text.StringBuilder
        Try
            dtMain = labResultBLL.GetIsolation(Searchval)
            If dtMain.Rows.Count > 0 Then
                sbRcollectinfo.AppendLine("<Ul>")
                For Each drow As DataRow In dtMain.Rows
                    ' Follows the same steps as the culture lookup, except that apostrophes are
                    ' escaped before periods.
                    sbRcollectinfo.AppendLine("<li><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertIsolation('" & drow("GRC_DESC").Replace("'", "\'").Replace(".", "\.") & "','" & Server.UrlEncode(drow("GR_CODE")) & "');" & """" & ">" & HighlightMatch(drow("GRC_DESC").ToString(), Searchval) & "</a></li>")
                Next
                sbRcollectinfo.AppendLine("</Ul>")
            Else
                sbRcollectinfo.AppendLine("<Ul>")
                sbRcollectinfo.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sbRcollectinfo.AppendLine("</Ul>")
            End If
            Response.Write(sbRcollectinfo.ToString())
        Catch loExp As Exception
            Dim loLogFile As New GenFunction
            loLogFile.AddToLogFile("LRAjaxRequest LR_Culture Method :" & loExp.Message, Nothing, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds one entry's HTML label. Every case-insensitive occurrence of search in text is
    ''' wrapped in a red span, and all of text is HTML-encoded. For example, text "Blood Culture"
    ''' with search "cul" gives "Blood &lt;span style='color:red'&gt;Cul&lt;/span&gt;ture".
    ''' </summary>
    Private Function HighlightMatch(ByVal text As String, ByVal search As String) As String
        ' A null or empty search returns the whole text encoded with no spans, which is the case
        ' for lookups called without a filter.
        If String.IsNullOrEmpty(search) Then Return Server.HtmlEncode(text)
        Dim sb As New Text.StringBuilder
        Dim pos As Integer = 0
        ' Regex.Escape makes the search literal, so "a.b" does not match "axb". Matches are found
        ' left to right without overlapping.
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, System.Text.RegularExpressions.Regex.Escape(search), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            sb.Append(Server.HtmlEncode(text.Substring(pos, m.Index - pos)))
            sb.Append("<span style='color:red'>").Append(Server.HtmlEncode(m.Value)).Append("</span>")
            ' pos marks the first character not yet copied. For text "Aa" and search "a", the
            ' first match at 0 sets pos to 1 and the second sets it to 2, giving two adjacent
            ' spans and an empty tail.
            pos = m.Index + m.Length
        Next
        ' Copies whatever follows the last match, or the whole text when nothing matched.
        sb.Append(Server.HtmlEncode(text.Substring(pos)))
        Return sb.ToString()
    End Function

#End Region
End Class
