''' <summary>
''' Builds the commands of the consultation's image tables (schema.sql beside clsImage.vb). Every
''' value is a parameter, never text pasted into the SQL.
''' </summary>
Public Class clsSQL

    ''' <summary>
    ''' Returns the consultation's rows from image_info; like every builder here, the command has no
    ''' connection yet, and clsDB attaches one when it fills a table or runs the command.
    ''' </summary>
    Public Function frmConsultation_GetImageList(ByVal psConsultNo As String) As NpgsqlCommand

        Return Command("SELECT * FROM image_info WHERE consult_no = @consult_no", psConsultNo)

    End Function

    Public Function frmConsultation_GetImage(ByVal psConsultID As String) As NpgsqlCommand

        ' psConsultID is bound to the consult_no placeholder, so this selects image_dtl rows by
        ' consultation number, just as the list query does for image_info.
        Return Command("SELECT * FROM image_dtl WHERE consult_no = @consult_no", psConsultID)

    End Function

    ''' <summary>
    ''' The two tables are deleted by separate commands keyed on the same consult_no, so removing a
    ''' consultation's images takes both this one and frmConsultation_DeleteImageInfo.
    ''' </summary>
    Public Function frmConsultation_DeleteImageDtl(ByVal psConsultNo As String) As NpgsqlCommand

        Return Command("DELETE FROM image_dtl WHERE consult_no = @consult_no", psConsultNo)

    End Function

    Public Function frmConsultation_DeleteImageInfo(ByVal psConsultNo As String) As NpgsqlCommand

        Return Command("DELETE FROM image_info WHERE consult_no = @consult_no", psConsultNo)

    End Function

    ''' <summary>Inserts the arguments with img_remark of row i of the view.</summary>
    Public Function frmConsultation_InsertImageInfo(ByVal psConsultNo As String, ByVal psRegNo As String, ByVal psStaffName_tc As String, _
                                                    ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                                    ByVal psCMPCode As String, ByVal pdvImageInfo As DataView, ByVal i As Integer, _
                                                    ByVal psCreateBy As String, ByVal pdtCreateDt As DateTime) As NpgsqlCommand

        ' Command has already added consult_no, so only the other eight parameters are added
        ' below; placeholders are matched by name, so the order of the adds does not matter.
        Dim cmd As NpgsqlCommand = Command("INSERT INTO image_info (consult_no, reg_no, staff_name_tc, staff_name_sc, staff_name_en, cmp_code, img_remark, create_by, create_dt) " & _
                                           "VALUES (@consult_no, @reg_no, @staff_name_tc, @staff_name_sc, @staff_name_en, @cmp_code, @img_remark, @create_by, @create_dt)", psConsultNo)
        cmd.Parameters.AddWithValue("reg_no", psRegNo)
        cmd.Parameters.AddWithValue("staff_name_tc", psStaffName_tc)
        cmd.Parameters.AddWithValue("staff_name_sc", psStaffName_sc)
        cmd.Parameters.AddWithValue("staff_name_en", psStaffName_en)
        cmd.Parameters.AddWithValue("cmp_code", psCMPCode)
        ' The DataView indexer gives the row at position i in the view's current filter and sort
        ' order, so a RowFilter changes which row i means; ToString turns a DBNull remark into an
        ' empty string.
        cmd.Parameters.AddWithValue("img_remark", pdvImageInfo(i)("img_remark").ToString)
        cmd.Parameters.AddWithValue("create_by", psCreateBy)
        cmd.Parameters.AddWithValue("create_dt", pdtCreateDt)
        Return cmd

    End Function

    ''' <summary>Inserts the arguments with img_path of row i of the view.</summary>
    Public Function frmConsultation_InsertImageDtl(ByVal psConsultNo As String, ByVal psStaffName As String, ByVal psCMPCode As String, _
                                                   ByVal pdvImage As DataView, ByVal i As Integer, _
                                                   ByVal psCreateBy As String, ByVal pdtCreateDt As DateTime) As NpgsqlCommand

        Dim cmd As NpgsqlCommand = Command("INSERT INTO image_dtl (consult_no, staff_name, cmp_code, img_path, create_by, create_dt) " & _
                                           "VALUES (@consult_no, @staff_name, @cmp_code, @img_path, @create_by, @create_dt)", psConsultNo)
        cmd.Parameters.AddWithValue("staff_name", psStaffName)
        cmd.Parameters.AddWithValue("cmp_code", psCMPCode)
        ' As for the remark, i counts positions in the view's current order, and a DBNull path is
        ' stored as an empty string.
        cmd.Parameters.AddWithValue("img_path", pdvImage(i)("img_path").ToString)
        cmd.Parameters.AddWithValue("create_by", psCreateBy)
        cmd.Parameters.AddWithValue("create_dt", pdtCreateDt)
        Return cmd

    End Function

    ''' <summary>
    ''' Every builder goes through here, so each command carries consult_no as its first parameter.
    ''' </summary>
    Private Function Command(ByVal psSQL As String, ByVal psConsultNo As String) As NpgsqlCommand

        Dim cmd As New NpgsqlCommand(psSQL)
        cmd.Parameters.AddWithValue("consult_no", psConsultNo)
        Return cmd

    End Function

End Class
