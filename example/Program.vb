' Saves the images that the user put into root\Image\TEMP for a consultation, then prints the rows
' that the library returns. Arguments: the consultation number, then the images' paths.
Module Program

    Sub Main(ByVal args() As String)

        Dim dtImage As New DataTable
        dtImage.Columns.Add("img_path")
        dtImage.Columns.Add("img_ori_path")
        Dim dtInfo As New DataTable
        dtInfo.Columns.Add("img_remark")
        For Each sPath As String In args.Skip(1)
            dtImage.Rows.Add(sPath, "")
            dtInfo.Rows.Add(sPath)
        Next

        Dim img As New DLL_Image.clsImage("tc", 0)
        Console.WriteLine("Full_SaveImageInfo: " & img.Full_SaveImageInfo(args(0), "", "", "", "", "", New DataView(dtInfo), dtImage, "example", Now, False, New DLL_Connection.clsDB))
        For Each dr As DataRow In img.GetImage(args(0)).Rows
            Console.WriteLine("image: " & dr("img_path"))
        Next
        For Each dr As DataRow In img.RefreshPatImagList(args(0)).Rows
            Console.WriteLine("info: " & dr("img_remark"))
        Next

    End Sub

End Module
