' clsImage's file saves: real files under a temporary root, named by the Config under $HOME.
<Collection("clsImage")>
Public Class FileJobTests

    ''' <summary>
    ''' Each test gets its own root because xUnit makes a new instance per test; GetTempPath already
    ''' ends in a separator, so the GUID is appended directly.
    ''' </summary>
    Private ReadOnly root As String = Path.GetTempPath() & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' A fresh consultation number per instance keeps each test's database rows apart.
    ''' </summary>
    Private ReadOnly c As String = DatabaseJobTests.NewConsult()

    Private Shared Sub WriteConfig(ByVal sType As String, ByVal sSource As String)
        Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.MITATRO"
        Directory.CreateDirectory(dir)
        ' Source is left out entirely when sSource is Nothing, which the theory below uses for its
        ' no-Source case.
        File.WriteAllText(dir & "\Config", "<Config><Setting><name>Type</name><value>" & sType & "</value></Setting>" & _
                          If(sSource Is Nothing, "", "<Setting><name>Source</name><value>" & sSource & "</value></Setting>") & "</Config>")
    End Sub

    ' Puts each named file into root\Image\TEMP, holding its own name.
    Private Sub PutTemp(ParamArray name() As String)
        Directory.CreateDirectory(root & "\Image\TEMP")
        For Each s As String In name
            File.WriteAllText(root & "\Image\TEMP\" & s, s)
        Next
    End Sub

    ' An image table of (img_path, img_ori_path) pairs, both under root\Image\TEMP.
    Private Function Images(ParamArray pair() As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("img_path")
        dt.Columns.Add("img_ori_path")
        For i As Integer = 0 To pair.Length - 1 Step 2
            ' The arguments are read in pairs: Images("a", "", "b", "c") gives (root\Image\TEMP\a,
            ' "") and (root\Image\TEMP\b, root\Image\TEMP\c), so an empty original stays empty
            ' rather than becoming a path.
            dt.Rows.Add(root & "\Image\TEMP\" & pair(i), If(pair(i + 1) = "", "", root & "\Image\TEMP\" & pair(i + 1)))
        Next
        Return dt
    End Function

    Private Function SaveDtl(ByVal dt As DataTable) As Boolean
        Return New clsImage("tc", 0).SaveImageDtl(c, "P1", "R1", "staff", "CMP", dt, "user", Now, False, New DLL_Connection.clsDB)
    End Function

    Private Function Final(ByVal name As String) As String
        ' The path of a file inside the consultation's folder under root\Image.
        Return root & "\Image\" & c & "\" & name
    End Function

    <Fact>
    Public Sub SaveImageDtl_names_the_files_after_the_consultation_and_moves_TEMP()
        WriteConfig("0", root & "\Store")
        ' TEMP-3.jpg is listed below but never created, and TEMP-4.jpg sits beside its (EDIT)
        ' copy, which is the one listed.
        PutTemp("TEMP-1(EDIT).jpg", "TEMP-2.jpg", "TEMP-4.jpg", "TEMP-4(EDIT).jpg")

        Assert.True(SaveDtl(Images("TEMP-1(EDIT).jpg", "", "TEMP-2.jpg", "", "TEMP-3.jpg", "", "TEMP-4(EDIT).jpg", "")))

        ' Each listed file is expected under the consultation's number with its position, holding
        ' the content of the listed (EDIT) file.
        Assert.Equal("TEMP-1(EDIT).jpg", File.ReadAllText(Final(c & "-1.jpg")))
        Assert.Equal("TEMP-2.jpg", File.ReadAllText(Final(c & "-2.jpg")))
        Assert.Equal("TEMP-4(EDIT).jpg", File.ReadAllText(Final(c & "-4.jpg")))
        Assert.False(Directory.Exists(root & "\Image\TEMP"))
        ' After sorting, c's entries come before TEMP-3.jpg because c starts with "C"; the missing
        ' file is expected only as a path under the consultation's folder, with its name
        ' unchanged.
        Assert.Equal({Final(c & "-1.jpg"), Final(c & "-2.jpg"), Final(c & "-4.jpg"), Final("TEMP-3.jpg")}, DatabaseJobTests.Column(New clsImage("tc", 0).GetImage(c), "img_path"))
    End Sub

    <Fact>
    Public Sub Full_SaveImageInfo_puts_each_edited_copy_in_its_originals_place()
        WriteConfig("0", root & "\Store")
        ' TEMP-2(EDIT).jpg is given OLD-2.jpg as its original, while TEMP-1(EDIT).jpg has none.
        PutTemp("TEMP-1.jpg", "TEMP-1(EDIT).jpg", "OLD-2.jpg", "TEMP-2(EDIT).jpg")
        Dim img As New clsImage("tc", 0)

        Assert.True(img.Full_SaveImageInfo(c, "R1", "tc", "sc", "en", "CMP", DatabaseJobTests.Rows("img_remark", "r1", "r2"), _
                                           Images("TEMP-1(EDIT).jpg", "", "TEMP-2(EDIT).jpg", "OLD-2.jpg"), "user", Now, False, New DLL_Connection.clsDB))

        ' The folder must hold exactly the two edited contents, so neither TEMP-1.jpg nor
        ' OLD-2.jpg may be among them.
        Assert.Equal({"TEMP-1(EDIT).jpg", "TEMP-2(EDIT).jpg"}, Directory.GetFiles(root & "\Image\" & c).Select(Function(f) File.ReadAllText(f)).OrderBy(Function(s) s))
        Assert.Equal({Final("TEMP-1.jpg"), Final("TEMP-2.jpg")}, DatabaseJobTests.Column(img.GetImage(c), "img_path"))
        Assert.Equal({"r1", "r2"}, DatabaseJobTests.Column(img.RefreshPatImagList(c), "img_remark"))
    End Sub

    <Fact>
    Public Sub A_Type_1_Config_stores_under_the_share()
        ' Stripping a leading "/" lets "\\" plus share form the expected stored path without a
        ' doubled separator.
        Dim share As String = root.TrimStart("/"c)
        WriteConfig("1", share)
        PutTemp("TEMP-1.jpg")

        Assert.True(SaveDtl(Images("TEMP-1.jpg", "")))

        Assert.True(File.Exists(Final(c & "-1.jpg")))
        ' The file is checked under root, while the stored path is expected to begin with "\\" and
        ' the share.
        Assert.Equal({"\\" & share & "\Image\" & c & "\" & c & "-1.jpg"}, DatabaseJobTests.Column(New clsImage("tc", 0).GetImage(c), "img_path"))
    End Sub

    <Theory>
    <InlineData("9", "\tmp\Store")>
    <InlineData("0", Nothing)>
    Public Sub A_Config_with_an_unknown_Type_or_no_Source_gives_an_empty_root(ByVal sType As String, ByVal sSource As String)
        WriteConfig(sType, sSource)

        ' No file is put into TEMP here, yet the save is still expected to return True.
        Assert.True(SaveDtl(Images("TEMP-1.jpg", "")))

        ' With an empty root, the stored path is expected to begin at "\Image\".
        Assert.Equal({"\Image\" & c & "\TEMP-1.jpg"}, DatabaseJobTests.Column(New clsImage("tc", 0).GetImage(c), "img_path"))
    End Sub

End Class
