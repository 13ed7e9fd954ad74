' Looks up people in the directory by a typed name, lists their account name, phone numbers and
' mail in a pageable, sortable grid, and shows the selected person's directory photo. A search
' fills a DataTable kept in ViewState, and BindGridView turns that table into a DataView sorted by
' the sort expression held in ViewState. Sorting and paging postbacks only change that expression
' or the page index and then rebind. Clicking a row posts back a Select command, whose handler
' queries the directory again by the row's first cell and passes the result to GetPic, which
' writes the photo as a .jpg beside the page.
Imports System.IO
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Drawing.Image
Imports System.Drawing
Imports System.Web.UI.WebControls

Public Class _Default
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Starts empty on every request; btnSearch_Click1 gives it its five columns, and later
    ''' requests read the table back from ViewState rather than from this field.
    ''' </summary>
    Dim dtPerson As New DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On the first request no table is in ViewState yet, so BindGridView binds nothing; it
        ' only needs the default sort expression to be in place for later rebinds.
        If Not IsPostBack Then
            pnlChkBoxes.Visible = True
            gvPerson.AllowPaging = True
            gvPerson.PageSize = 10

            gvPerson.AllowSorting = True
            ' The sort expression is always "column direction" with a single space, because
            ' gvPerson_Sorting splits it on that space.
            Me.ViewState("SortExpression") = "UserName" & " " & "ASC"
            BindGridView()

        End If

    End Sub


    Protected Sub btnSearch_Click1(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        ' Clears the photos that GetPic saved as .jpg files in the page folder before a new result
        ' set is built.
        Dim imageFiles As String() = Directory.GetFiles(Server.MapPath(""), "*.jpg")

        For Each imageFile As String In imageFiles
            File.Delete(imageFile)
        Next

        ' Clears the selection, so that no row from the previous result stays highlighted.
        gvPerson.SelectedIndex = -1


        ' Column order must match the argument order of the Rows.Add calls below.
        dtPerson.Columns.Add("UserName")
        dtPerson.Columns.Add("Telephone")
        dtPerson.Columns.Add("ipPhone")
        dtPerson.Columns.Add("mobile")
        dtPerson.Columns.Add("mail")

        ' Storing the table here lets BindGridView, the sorting handler and the paging handler
        ' rebuild the grid on later postbacks without searching the directory again.
        Me.ViewState("dtPerson") = dtPerson

        ' CheckBox1 swaps which grid columns are shown: unchecked shows columns 2 and 3 and hides
        ' 4, checked does the reverse.
        If CheckBox1.Checked = False Then
            gvPerson.Columns(4).Visible = False
            gvPerson.Columns(2).Visible = True
            gvPerson.Columns(3).Visible = True
        Else
            gvPerson.Columns(4).Visible = True
            gvPerson.Columns(2).Visible = False
            gvPerson.Columns(3).Visible = False
        End If

        Using entry As New DirectoryEntry
            Using dirsearcher As New DirectorySearcher(entry)
                ' anr matches the typed text against several name attributes at once;
                ' EscapeLdapValue keeps brackets, asterisks and backslashes in the text from
                ' changing the filter's structure.
                dirsearcher.Filter = "(&(objectCategory=person)(anr=" & EscapeLdapValue(tbFirst.Text) & "))"
                dirsearcher.SearchScope = SearchScope.Subtree
                dirsearcher.PropertiesToLoad.Add("sAMAccountName")
                dirsearcher.PropertiesToLoad.Add("displayName")
                dirsearcher.PropertiesToLoad.Add("givenName")
                dirsearcher.PropertiesToLoad.Add("sn")
                dirsearcher.PropertiesToLoad.Add("distinguishedName")
                dirsearcher.PropertiesToLoad.Add("telephoneNumber")
                dirsearcher.PropertiesToLoad.Add("ipPhone")
                dirsearcher.PropertiesToLoad.Add("mobile")
                dirsearcher.PropertiesToLoad.Add("mail")
                ' The server sorts by surname, but the grid's display order comes from the
                ' ViewState sort expression applied in BindGridView.
                dirsearcher.Sort.PropertyName = "sn"
                dirsearcher.Sort.Direction = System.DirectoryServices.SortDirection.Ascending

                Using allusers As SearchResultCollection = dirsearcher.FindAll

                    ' If nothing matches, the sub exits without rebinding, and the checkbox panel
                    ' stays as it was.
                    If allusers.Count > 0 Then
                        Dim userName As String = Nothing
                        Dim telephone As String = Nothing
                        Dim ipPhone As String = Nothing
                        Dim mobile As String = Nothing
                        Dim mail As String = Nothing


                        For Each user As SearchResult In allusers
                            Try
                                ' Indexing (0) throws when the attribute has no value; the catch
                                ' then falls back to displayName, and
                                ' gvPerson_SelectedIndexChanged mirrors this fallback.
                                userName = user.Properties("sAMAccountName")(0).ToString
                            Catch
                                userName = user.Properties("displayName")(0).ToString
                            End Try

                            Try
                                ' A value of up to 13 characters is kept, and a 14-character value
                                ' becomes "Not a number". A missing attribute throws on (0) and
                                ' becomes "Empty", which the filter below relies on.
                                If Len(user.Properties("telephoneNumber")(0).ToString) <= 13 Then
                                    telephone = user.Properties("telephoneNumber")(0).ToString
                                Else
                                    telephone = "Not a number"
                                End If
                            Catch
                                telephone = "Empty"
                            End Try
                            Try
                                If Len(user.Properties("ipPhone")(0).ToString) <= 13 Then
                                    ipPhone = user.Properties("ipPhone")(0).ToString
                                Else
                                    ipPhone = "Not a number"
                                End If
                            Catch
                                ipPhone = "Empty"
                            End Try
                            Try
                                If Len(user.Properties("mobile")(0).ToString) <= 13 Then
                                    mobile = user.Properties("mobile")(0).ToString
                                Else
                                    mobile = "Not a number"
                                End If
                            Catch
                                mobile = "Empty"
                            End Try
                            Try
                                mail = user.Properties("mail")(0).ToString
                            Catch
                                mail = "Empty"
                            End Try
                            ' The table is rebound once per directory result, so after the loop
                            ' the grid shows every row that was added.
                            If Me.ViewState("dtPerson") IsNot Nothing Then
                                Dim dtPerson As DataTable = DirectCast(Me.ViewState("dtPerson"), DataTable)
                                ' With cbShowAll checked, every result is listed, including people
                                ' without any phone number.
                                If cbShowAll.Checked = True Then
                                    dtPerson.Rows.Add(userName, telephone, ipPhone, mobile, mail)
                                Else
                                    ' Three "Empty" placeholders mean no number at all; without
                                    ' cbShowAll a person with no desk, internal or mobile number
                                    ' is left out.
                                    If telephone = "Empty" AndAlso ipPhone = "Empty" AndAlso mobile = "Empty" Then
                                    Else
                                        dtPerson.Rows.Add(userName, telephone, ipPhone, mobile, mail)
                                    End If
                                End If
                                Me.BindGridView()
                                ' Hides the checkbox panel once a result has been processed; only
                                ' Page_Load shows it again.
                                pnlChkBoxes.Visible = False
                            End If
                        Next

                    Else
                        Exit Sub
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub BindGridView()
        If Me.ViewState("dtPerson") IsNot Nothing Then
            Dim dtPerson As DataTable = DirectCast(Me.ViewState("dtPerson"), DataTable)
            Dim dv As DataView = New DataView(dtPerson)
            ' Uses the "column ASC|DESC" string that Page_Load and gvPerson_Sorting keep up to
            ' date.
            dv.Sort = Me.ViewState("SortExpression").ToString
            gvPerson.DataSource = dv
            gvPerson.DataBind()
        End If
    End Sub


    Protected Sub gvPerson_RowDataBound(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Makes each data row clickable: the onclick posts back "Select$" plus the row index,
            ' and that postback raises gvPerson_SelectedIndexChanged.
            e.Row.Attributes.Add("onmouseover", "this.style.cursor='hand';this.style.textDecoration='underline';")
            e.Row.Attributes.Add("onmouseout", "this.style.textDecoration='none';")
            e.Row.Attributes.Add("onclick", ClientScript.GetPostBackClientHyperlink(Me.gvPerson, "Select$" & e.Row.RowIndex.ToString))
        End If
    End Sub

    Protected Sub gvPerson_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' After a page change the selected index would point to a different person, so the
        ' selection and the photo are cleared.
        gvPerson.SelectedIndex = -1
        image1.Visible = False
        gvPerson.PageIndex = e.NewPageIndex
        Me.BindGridView()
    End Sub


    Protected Sub gvPerson_Sorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ' The stored expression splits into the column in (0) and the direction in (1).
        Dim strSortExpression As String() = Me.ViewState("SortExpression").ToString().Split(New Char() {" "c})
        ' A second click on the same column toggles the direction: "UserName ASC" becomes
        ' "UserName DESC". Clicking any other column, for example mail, gives "mail ASC".
        If strSortExpression(0) = e.SortExpression Then
            If strSortExpression(1) = "ASC" Then
                Me.ViewState("SortExpression") = e.SortExpression & " DESC"
            Else
                Me.ViewState("SortExpression") = e.SortExpression & " ASC"
            End If
        Else
            Me.ViewState("SortExpression") = e.SortExpression & " ASC"
        End If
        Me.BindGridView()
    End Sub


    Private Sub gvPerson_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gvPerson.SelectedIndexChanged
        Dim rw As GridViewRow = gvPerson.SelectedRow
        ' Cell text is HTML-encoded by the grid, so it is decoded back to the raw account or
        ' display name before it is used in the filter.
        Dim strsAMAccountName As String = Server.HtmlDecode(rw.Cells(0).Text)
        Using entry As New DirectoryEntry
            Using dirsearcher As New DirectorySearcher(entry)
                dirsearcher.Filter = "(&(objectCategory=user)(sAMAccountName=" & EscapeLdapValue(strsAMAccountName) & "))"
                dirsearcher.SearchScope = SearchScope.Subtree
                dirsearcher.PropertiesToLoad.Add("thumbnailPhoto")

                Dim result As SearchResult = dirsearcher.FindOne
                ' If no user matches, result is Nothing and GetPic throws on it. The catch then
                ' retries, treating the cell text as a displayName, which matches the fallback
                ' used when the rows were built.
                Try
                    GetPic(result, strsAMAccountName)
                Catch
                    dirsearcher.Filter = "(&(objectCategory=user)(displayName=" & EscapeLdapValue(strsAMAccountName) & "))"
                    dirsearcher.PropertiesToLoad.Add("thumbnailPhoto")
                    result = dirsearcher.FindOne
                    GetPic(result, strsAMAccountName)
                End Try

            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Saves the photo under the cell's name with a .jpg extension in the page folder and points
    ''' image1 at it. If the entry has no thumbnailPhoto, the image is hidden.
    ''' </summary>
    Private Sub GetPic(User As SearchResult, strsAMAccountName As String)
        If User.Properties.Contains("thumbnailPhoto") Then
            Dim baseFolder As String = Path.GetFullPath(Server.MapPath("")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim targetFile As String = Path.GetFullPath(Path.Combine(baseFolder, strsAMAccountName & ".jpg"))
            ' The name is used as a file name. If it contains a path separator or "..", for
            ' example "a\b", the resolved folder is not baseFolder, so nothing is written and the
            ' image stays hidden.
            If Not String.Equals(Path.GetDirectoryName(targetFile), baseFolder, StringComparison.OrdinalIgnoreCase) Then
                image1.Visible = False
                Return
            End If
            ' thumbnailPhoto holds the encoded image bytes, which FromStream decodes before they
            ' are saved to the target file.
            Dim bytes As Byte() = DirectCast(User.Properties("thumbnailPhoto")(0), Byte())
            Using ms As New MemoryStream(bytes)
                Dim photo = FromStream(ms)
                photo.Save(targetFile)
                photo.Dispose()
                ' The URL is relative, so it resolves to the file just saved beside the page.
                image1.ImageUrl = strsAMAccountName & ".jpg"
                image1.AlternateText = "Users Picture"
                image1.Visible = True
            End Using
        Else
            image1.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Escapes the characters that are special in an LDAP filter value, each as a backslash
    ''' followed by two hex digits: for example, "a*(b)" becomes "a\2a\28b\29". Any other character
    ''' is copied unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapValue(ByVal value As String) As String
        ' A Nothing input becomes an empty string, so the caller's string concatenation still
        ' works.
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
