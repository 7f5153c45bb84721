' Saves, lists and deletes a consultation's image records, and moves the image files on disk from
' a working TEMP folder into a folder named after the consultation number. Query text comes from
' clsSQL and runs through a clsDB that the caller passes in, so the caller decides which
' connection the inserts and deletes share. The save methods clear view filters and insert one row
' per image. They then rename files whose path holds "(EDIT)" over their unedited copies, move the
' TEMP folder, and rewrite each stored path into the consultation folder before inserting the
' detail rows. The root folder is read from an XML config file by sFilePath each time it is
' needed.
Imports System.IO
Imports System.IO.Path
Imports System.Data
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Environment

Public Class clsImage

#Region "Connection DB"

    Protected GV As New DLL_Others.clsOther
    Protected EL As New DLL_Error_Log.clsErrorLog
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' RefreshPatImagList and GetImage both replace this instance, so it always holds the result of
    ''' the latest of those calls.
    ''' </summary>
    Private db As New DLL_Connection.clsDB

#End Region

#Region "Declaration"

    Private encryptKey As String = "mitatro_free"
    Private cSelectForeColor As Color = Color.LightSalmon
    Private msLang As String = "tc"
    Private miGuard As Integer = 0

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Stores the language code and guard value for the lifetime of the instance.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)

        msLang = psLang
        miGuard = piGuard

    End Sub

#End Region

    ''' <summary>
    ''' Builds a clsDB from the image-list query for the consultation, keeps it in the shared db
    ''' field and also returns it.
    ''' </summary>
    Public Function RefreshPatImagList(ByVal sConsultNo As String) As DLL_Connection.clsDB

        db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetImageList(sConsultNo))
        Return db

    End Function

    ''' <summary>
    ''' Runs the detail delete, then the info delete, on the caller's connection. Because And is
    ''' used rather than AndAlso, the second delete runs even when the first returns False. If
    ''' either returns False, the function ends without a Return, which yields False. An exception
    ''' goes to EL.errLog and also yields False.
    ''' </summary>
    Public Function DeleteImage(ByVal sConsultNo As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean

        Try

            If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteImageDtl(sConsultNo), True, "", "mitatro") And _
                dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteImageInfo(sConsultNo), True, "", "mitatro") Then

                Return True

            End If

        Catch ex As Exception

            EL.errLog(ex, "")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Combines the info inserts of SaveImageInfo with the file moves and detail inserts. Steps run
    ''' in order, and the first failing insert returns False, with earlier statements already sent
    ''' through dbSave.
    ''' </summary>
    Public Function Full_SaveImageInfo(ByVal psConsultNo As String, ByVal psRegNo As String, ByVal psStaffName_tc As String, _
                                  ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                  ByVal psCMPCode As String, ByVal pdvImageInfo As DataView, _
                                  ByVal pdvImage As DataTable, ByVal psCreateBy As String, _
                                  ByVal pdtCreateDt As DateTime, ByVal bReEdit As Boolean, ByRef dbSave As DLL_Connection.clsDB) As Boolean


        Try

            ' Clearing the filter makes Count cover every row, so each row index i passed to the
            ' query builder is inserted.
            pdvImageInfo.RowFilter = ""

            'Insert Image Info
            For i As Integer = 0 To pdvImageInfo.Count - 1

                If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertImageInfo(psConsultNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, psCMPCode, pdvImageInfo, i, psCreateBy, pdtCreateDt), True, "", "mitatro") = False Then

                    Return False
                End If

            Next


            Dim vImage As DataView = New DataView(pdvImage)
            vImage.RowFilter = ""

            'New Consult from Copy
            If bReEdit = False Then

                ' For a new consultation, any existing consultation folder is removed first,
                ' because Directory.Move at the end fails when the destination already exists.
                If Directory.Exists(sFilePath() & "\Image\" & psConsultNo) Then
                    Directory.Delete(sFilePath() & "\Image\" & psConsultNo, True)
                End If

            End If


            For Each drImg As DataRow In vImage.Table.Rows

                ' With no original path, the unedited sibling is deleted, and the edited file is
                ' then renamed onto its name, since Rename fails when the target exists.
                If drImg("img_ori_path").ToString.Trim = "" Then

                    If drImg("img_path").ToString.IndexOf("(EDIT") > -1 Then

                        If File.Exists(Replace(drImg("img_path").ToString, "(EDIT)", "")) Then

                            File.Delete(Replace(drImg("img_path").ToString, "(EDIT)", ""))

                        End If

                        Rename(drImg("img_path").ToString, Replace(drImg("img_path").ToString, "(EDIT)", ""))

                        drImg("img_path") = Replace(drImg("img_path").ToString, "(EDIT)", "")

                    End If

                Else

                    ' With an original path, the file at img_ori_path is deleted instead. For
                    ' example, "a\x(EDIT).jpg" with original "a\x.jpg" ends as "a\x.jpg".
                    If drImg("img_path").ToString.IndexOf("(EDIT") > -1 Then

                        If File.Exists(drImg("img_ori_path").ToString) Then

                            File.Delete(drImg("img_ori_path").ToString)

                        End If

                        Rename(drImg("img_path").ToString, Replace(drImg("img_path").ToString, "(EDIT)", ""))

                        drImg("img_path") = Replace(drImg("img_path").ToString, "(EDIT)", "")

                    End If

                End If

            Next

            ' Runs after the renames, so the folder is moved with the files already under their
            ' final names.
            If Directory.Exists(sFilePath() & "\Image\TEMP") Then

                Directory.Move(sFilePath() & "\Image\TEMP", sFilePath() & "\Image\" & psConsultNo)

            End If


            For i As Integer = 0 To vImage.Count - 1

                ' Keeps only the file name and rebuilds the folder. For example,
                ' "D:\Image\TEMP\p1.jpg" with consultation C7 becomes sFilePath &
                ' "\Image\C7\p1.jpg".
                vImage(i)("img_path") = sFilePath() & "\Image\" & psConsultNo & "\" & vImage(i)("img_path").ToString.Trim.Substring(vImage(i)("img_path").ToString.Trim.LastIndexOf("\") + 1)

                If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertImageDtl(psConsultNo, psStaffName_tc, psCMPCode, vImage, i, psCreateBy, pdtCreateDt), True, "", "mitatro") = False Then

                    Return False

                End If

            Next


            Return True
        Catch ex As Exception

            EL.errLog(ex, "")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same info-row loop as Full_SaveImageInfo, without any file or detail work.
    ''' </summary>
    Public Function SaveImageInfo(ByVal psConsultNo As String, ByVal psRegNo As String, ByVal psStaffName_tc As String, _
                                  ByVal psStaffName_sc As String, ByVal psStaffName_en As String, _
                                  ByVal psCMPCode As String, ByVal pdvImageInfo As DataView, _
                                  ByVal psCreateBy As String, _
                                  ByVal pdtCreateDt As DateTime, ByRef dbSave As DLL_Connection.clsDB) As Boolean


        Try

            pdvImageInfo.RowFilter = ""

            'Insert Image Info
            For i As Integer = 0 To pdvImageInfo.Count - 1

                If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertImageInfo(psConsultNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, psCMPCode, pdvImageInfo, i, psCreateBy, pdtCreateDt), True, "", "mitatro") = False Then

                    Return False
                End If

            Next


            Return True
        Catch ex As Exception

            EL.errLog(ex, "")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Like the file part of Full_SaveImageInfo, but it also replaces the TEMP prefix in file names
    ''' with the consultation number. It decides by whether the file at img_path exists, not by
    ''' img_ori_path.
    ''' </summary>
    Public Function SaveImageDtl(ByVal psConsultNo As String, ByVal psPatNo As String, ByVal psRegNo As String, _
                                  ByVal psStaffName As String, _
                                  ByVal psCMPCode As String, ByVal pdvImage As DataTable, _
                                  ByVal psCreateBy As String, _
                                  ByVal pdtCreateDt As DateTime, ByVal bReEdit As Boolean, ByRef dbSave As DLL_Connection.clsDB) As Boolean


        Try


            Dim vImage As DataView = New DataView(pdvImage)
            vImage.RowFilter = ""

            'New Consult from Copy
            If bReEdit = False Then

                If Directory.Exists(sFilePath() & "\Image\" & psConsultNo) Then
                    Directory.Delete(sFilePath() & "\Image\" & psConsultNo, True)
                End If

            End If

            For i As Integer = 0 To vImage.Count - 1

                ' Rows whose file is missing keep their path and are still rewritten and inserted
                ' below.
                If File.Exists(vImage(i)("img_path")) Then
                    ' The edited copy replaces its unedited file, as Rename fails when the target exists.
                    If vImage(i)("img_path").ToString.IndexOf("(EDIT)") > -1 AndAlso File.Exists(Replace(vImage(i)("img_path"), "(EDIT)", "")) Then
                        File.Delete(Replace(vImage(i)("img_path"), "(EDIT)", ""))
                    End If
                    Rename(vImage(i)("img_path"), Replace(vImage(i)("img_path"), "(EDIT)", ""))
                    vImage(i)("img_path") = Replace(vImage(i)("img_path"), "(EDIT)", "")
                    ' Trace for consultation C9: "…\TEMP\TEMP-3(EDIT).jpg" is renamed to
                    ' "…\TEMP\TEMP-3.jpg", then to "…\TEMP\C9-3.jpg".
                    Rename(vImage(i)("img_path"), Replace(vImage(i)("img_path"), "TEMP-", psConsultNo & "-"))
                    vImage(i)("img_path") = Replace(vImage(i)("img_path"), "TEMP-", psConsultNo & "-")
                    ' Changes only the stored string, turning "…\TEMP\C9-3.jpg" into
                    ' "…\C9\C9-3.jpg". The folder itself moves at the Directory.Move below.
                    vImage(i)("img_path") = Replace(vImage(i)("img_path"), "TEMP", psConsultNo)
                End If

            Next

            If Directory.Exists(sFilePath() & "\Image\TEMP") Then

                Directory.Move(sFilePath() & "\Image\TEMP", sFilePath() & "\Image\" & psConsultNo)

            End If


            For i As Integer = 0 To vImage.Count - 1

                ' Normalises every path to the consultation folder, whatever folder the row held,
                ' using the text after the last backslash.
                vImage(i)("img_path") = sFilePath() & "\Image\" & psConsultNo & "\" & vImage(i)("img_path").ToString.Trim.Substring(vImage(i)("img_path").ToString.Trim.LastIndexOf("\") + 1)

                If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertImageDtl(psConsultNo, psStaffName, psCMPCode, vImage, i, psCreateBy, pdtCreateDt), True, "", "mitatro") = False Then

                    Return False

                End If

            Next


            Return True
        Catch ex As Exception

            EL.errLog(ex, "")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as RefreshPatImagList, for the single-image query keyed by consultation ID.
    ''' </summary>
    Public Function GetImage(ByVal psConsultID As String)

        db = New DLL_Connection.clsDB(clsSQL.frmConsultation_GetImage(psConsultID))
        Return db

    End Function

    ''' <summary>
    ''' Returns the image root folder, or "" when the config cannot be read or lacks a usable Type
    ''' or Source. It re-reads the file on every call.
    ''' </summary>
    Private Function sFilePath() As String

        Dim ds As New DataSet
        Dim sConfigFileLoc As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\.MITATRO\Config"
        ' Strips "Lib\" from the assembly path, so a library in a Lib subfolder falls back to the
        ' config beside the application folder.
        Dim sAppPath As String = Replace(System.Reflection.Assembly.GetExecutingAssembly().Location, "Lib\", "")
        Dim sXMLFile As String = ""

        ' A config file in the user's Documents area takes precedence over the one next to the
        ' application.
        If IO.File.Exists(sConfigFileLoc) Then
            sXMLFile = sConfigFileLoc
        Else
            sXMLFile = sAppPath.Substring(0, sAppPath.LastIndexOf("\")) & "\Config"
        End If
        Dim sFType As String = ""
        Dim sFNet As String = ""

        Try
            ds.ReadXml(sXMLFile)

            If ds.Tables.Count = 0 Then Return ""

            With ds.Tables(0)
                If .Select("name = 'Type'").Length > 0 Then
                    sFType = .Select("name = 'Type'")(0).Item("value").ToString.Trim
                Else
                    Return ""
                End If
                If .Select("name = 'Source'").Length > 0 Then
                    sFNet = .Select("name = 'Source'")(0).Item("value").ToString.Trim
                    ' The string Type is compared with the numbers 0 and 1. Type 0 returns Source
                    ' up to its last backslash, so "D:\Data\db" gives "D:\Data". Type 1 prefixes
                    ' "\\", so "srv\share" gives "\\srv\share".
                    Select Case sFType
                        Case 0
                            Return sFNet.Substring(0, sFNet.LastIndexOf("\"))
                        Case 1
                            Return "\\" & sFNet
                        Case Else
                            Return ""
                    End Select
                Else
                    Return ""
                End If

            End With

        Catch ex As Exception

            ' A parse or conversion error, such as a non-numeric Type or a Source with no
            ' backslash, ends here with "".
            EL.errLog(ex, "")
            Return ""
        End Try

    End Function

End Class
