' clsImage's reads, deletes and info saves against the database named by DB_CONNECTION.
<Collection("clsImage")>
Public Class DatabaseJobTests

    Friend Shared Function NewConsult() As String
        ' "C" plus 12 hex digits gives a 13-character number that is new on each call, so tests
        ' that share one database never see each other's rows.
        Return "C" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    Friend Shared Function Column(ByVal db As DataTable, ByVal name As String) As String()
        ' Values are sorted so the assertions do not depend on the order the database returns; an
        ' empty table gives an empty array, which Assert.Empty accepts.
        Return db.Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString).OrderBy(Function(s) s).ToArray
    End Function

    Private Shared Function SaveInfo(ByVal consult As String, ByVal view As DataView) As Boolean
        Return New clsImage("tc", 0).SaveImageInfo(consult, "R1", "tc", "sc", "en", "CMP", view, "user", Now, New DLL_Connection.clsDB)
    End Function

    ' A view of one column, a row per value.
    Friend Shared Function Rows(ByVal column As String, ParamArray value() As String) As DataView
        Dim dt As New DataTable
        dt.Columns.Add(column)
        For Each s As String In value
            dt.Rows.Add(s)
        Next
        ' Each value becomes one row, so view(i) is the i-th value given, as long as no filter is
        ' set.
        Return New DataView(dt)
    End Function

    ' Stores detail rows as clsImage's saves do, through clsSQL and clsDB.
    Private Shared Sub SaveDetails(ByVal consult As String, ParamArray path() As String)
        Dim view As DataView = Rows("img_path", path)
        For i As Integer = 0 To path.Length - 1
            ' Each index i inserts row i of the view, so one detail row is stored per path.
            Assert.True(New DLL_Connection.clsDB().bExNonQuery(New DLL_SQL.clsSQL().frmConsultation_InsertImageDtl(consult, "staff", "CMP", view, i, "user", Now), True, "", ""))
        Next
    End Sub

    <Fact>
    Public Sub RefreshPatImagList_returns_only_the_consultations_info_rows()
        Dim a As String = NewConsult(), b As String = NewConsult()
        Assert.True(SaveInfo(a, Rows("img_remark", "a1", "a2")))
        Assert.True(SaveInfo(b, Rows("img_remark", "b1")))

        ' Only a's two remarks are expected; b's row, stored with the same other arguments, must
        ' not appear.
        Assert.Equal({"a1", "a2"}, Column(New clsImage("tc", 0).RefreshPatImagList(a), "img_remark"))
    End Sub

    <Fact>
    Public Sub GetImage_returns_the_consultations_detail_rows()
        Dim a As String = NewConsult(), b As String = NewConsult()
        SaveDetails(a, "x\1.jpg", "x\2.jpg")
        SaveDetails(b, "x\3.jpg")

        Assert.Equal({"x\1.jpg", "x\2.jpg"}, Column(New clsImage("tc", 0).GetImage(a), "img_path"))
    End Sub

    <Fact>
    Public Sub DeleteImage_deletes_both_tables_rows_of_the_consultation_only()
        Dim a As String = NewConsult(), b As String = NewConsult()
        For Each c As String In {a, b}
            Assert.True(SaveInfo(c, Rows("img_remark", "r1", "r2")))
            SaveDetails(c, "x\1.jpg", "x\2.jpg")
        Next
        Dim img As New clsImage("tc", 0)

        ' Both consultations have two info rows and two detail rows, so the checks below show that
        ' only a's rows went and b keeps two of each.
        Assert.True(img.DeleteImage(a, New DLL_Connection.clsDB))

        Assert.Empty(Column(img.RefreshPatImagList(a), "img_remark"))
        Assert.Empty(Column(img.GetImage(a), "img_path"))
        Assert.Equal(2, img.RefreshPatImagList(b).Rows.Count)
        Assert.Equal(2, img.GetImage(b).Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveImageInfo_clears_the_filter_and_stores_every_row()
        Dim a As String = NewConsult()
        Dim view As DataView = Rows("img_remark", "shown", "hidden")
        ' The filter leaves only "shown" visible, yet both remarks are expected back, sorted as
        ' "hidden", "shown".
        view.RowFilter = "img_remark = 'shown'"

        Assert.True(SaveInfo(a, view))

        Dim db As DataTable = New clsImage("tc", 0).RefreshPatImagList(a)
        Assert.Equal({"hidden", "shown"}, Column(db, "img_remark"))
        ' reg_no is "R1" on every row because SaveInfo passes it for the whole save.
        Assert.Equal({"R1", "R1"}, Column(db, "reg_no"))
    End Sub

    <Fact>
    Public Sub A_failed_database_call_returns_False_and_a_failed_insert_is_logged()
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        ' Counting the lines first lets the check below see growth whatever the log already held;
        ' a missing log counts as 0.
        Dim before As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        Dim good As String = Environment.GetEnvironmentVariable("DB_CONNECTION")
        ' An extra Database setting names a database the test expects not to exist, so every call
        ' below should fail to open a connection.
        Environment.SetEnvironmentVariable("DB_CONNECTION", good & ";Database=no_such_database")
        Try
            Assert.False(SaveInfo(NewConsult(), Rows("img_remark", "r1", "r2")))
            ' The log is only checked to have grown, not by how many lines, since the exception
            ' text written by errLog can span several lines.
            Assert.True(File.ReadAllLines(log).Length > before)
            Assert.False(New clsImage("tc", 0).DeleteImage(NewConsult(), New DLL_Connection.clsDB))
        Finally
            ' DB_CONNECTION is process-wide, so it is restored even when an assertion fails; the
            ' shared Collection keeps these tests from running at the same time as the others.
            Environment.SetEnvironmentVariable("DB_CONNECTION", good)
        End Try
    End Sub

End Class
