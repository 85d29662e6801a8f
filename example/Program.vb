' A short calling program: it creates the real classes, hands them to a Handler and reports through it.
Imports System.Configuration
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports ICS_DX_Controls
Imports Microsoft.Data.SqlClient

Module Program

    Sub Main()
        Dim db As New ICS.SqlDatabase(ConfigurationManager.AppSettings("ConnectionString"))
        Dim status As New BarStaticItem
        Dim memo As New ICS_DX_Memobox With {.Dock = DockStyle.Fill, .ReadOnly = True}
        Dim strip As New StatusStrip
        strip.Items.Add(status)
        Dim frm As New Form With {.Text = "CentralHandlerLibrary example", .Width = 640, .Height = 320}
        frm.Controls.Add(memo)
        frm.Controls.Add(strip)

        Dim hdl As New Handler(frm.Text, False, sApplicationVersion:="1.0") With {
            .DatabaseObject = db, .Language = New clsLanguage With {.CurrentLanguageID = 2}, .UserID = 1,
            .MessageHolderDevExpress = status, .MsgHistoryHolderDevExpress = memo}

        AddHandler frm.Shown,
            Sub()
                AddSampleMessage(db)
                hdl.Msg_Handler("Example started")
                Try
                    Throw New InvalidOperationException("The example failed on purpose")
                Catch ex As Exception
                    hdl.Err_Handler("Main", ex)
                End Try
                hdl.MLMsg_Handler("EXAMPLE_SAVED", MsgBoxStyle.Information, "3")
            End Sub
        Application.Run(frm)
    End Sub

    ''' <summary>
    ''' Adds the system message EXAMPLE_SAVED and its translation for language 2 when they are missing.
    ''' </summary>
    Private Sub AddSampleMessage(db As ICS.SqlDatabase)
        Using conn As SqlConnection = db.GetNewConnection()
            conn.Open()
            For Each sSQL As String In {"INSERT INTO SysMessage (ID, Name, Description) SELECT @ID, @Name, @Description " &
                                        "WHERE NOT EXISTS (SELECT 1 FROM SysMessage WHERE ID = @ID)",
                                        "INSERT INTO SysMessage_ML (SysMessageID, LanguageID, Description) SELECT @ID, @LanguageID, @Translation " &
                                        "WHERE NOT EXISTS (SELECT 1 FROM SysMessage_ML WHERE SysMessageID = @ID AND LanguageID = @LanguageID)"}
                Using cmd As New SqlCommand(sSQL, conn)
                    cmd.Parameters.AddWithValue("@ID", 1000)
                    cmd.Parameters.AddWithValue("@Name", "EXAMPLE_SAVED")
                    cmd.Parameters.AddWithValue("@Description", "Saved %V1% records")
                    cmd.Parameters.AddWithValue("@LanguageID", 2)
                    cmd.Parameters.AddWithValue("@Translation", "&Gespeichert: %V1% Datensaetze")
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

End Module
