''' <summary>
''' Shows a language picker with six radio buttons and a flag preview. The current language number
''' PELSAZO1.xLG_PG (1 to 6) selects the button and the flag on load. Changing the selection updates
''' the preview. OK stores a new choice in both ini files and reloads the text file.
''' </summary>
Friend Class languageF

#Region "STUP1"
	Private Sub cmdEsc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEsc.Click
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
	End Sub

	Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
		Dim N As Short
		For N = 0 To 5
			If optLg(N).Checked Then
				' Button index 0 to 5 becomes language number 1 to 6. For example, button 1
				' (English) gives 2, which maps to "UK".
				Dim NewLG_PG As Integer = N + 1

				If NewLG_PG <> PELSAZO1.xLG_PG Then
					PELSAZO1.xLG_PG = NewLG_PG
					Dim ITT_Inif_Key As String
					Select Case PELSAZO1.xLG_PG
						Case 2
							ITT_Inif_Key = "UK"
						Case 3
							ITT_Inif_Key = "NL"
						Case 4
							ITT_Inif_Key = "FR"
						Case 5
							ITT_Inif_Key = "SP"
						Case 6
							ITT_Inif_Key = "IT"
						' Number 1 (Deutsch) lands here.
						Case Else
							ITT_Inif_Key = "GR"
					End Select
					PELSAZO1.WriteIniString(PELSAZO1.ITT_Inifile, "Settings", "Language", ITT_Inif_Key)
					PELSAZO1.WriteIniString(PELSAZO1.ITT_Inifile2, "Settings", "Language", ITT_Inif_Key)
					' Texts are reloaded only when the language actually changed, after both ini
					' files hold the new key.
					LOAD_LG1.LoadTextFile(LCase(PELSAZO1.AppDir & "pelsazo.lg"), ITT_Inif_Key, PELSAZO1.MAX_SZ)
				End If
				Exit For
			End If
		Next N
		Me.DialogResult = Windows.Forms.DialogResult.OK
	End Sub

	Private Sub languageF_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.Text = USINGX.using1S("# - Select language ...", PELSAZO1.XXX_ITT)

		Dim SNS As String

		' The flag images use the same 1-based numbering as xLG_PG.
		Dim xBitMap As Bitmap = CType(imgFlags.Images.Item(PELSAZO1.xLG_PG), Bitmap)
		Me.Icon = Drawing.Icon.FromHandle(xBitMap.GetHicon)
		picFlag.Image = imgFlags.Images.Item(PELSAZO1.xLG_PG)

		SNS = "Wählen Sie hier die gewünschte Sprache." & vbCrLf
		SNS = SNS & "(Choose desired language.)"
		lblInfo.Text = SNS

		frmLg.Text = ""
		optLg.Item(0).Text = "Deutsch"
		optLg.Item(1).Text = "English"
		optLg.Item(2).Text = "Nederlands"
		optLg.Item(3).Text = "Français"
		optLg.Item(4).Text = "Español"
		optLg.Item(5).Text = "Italiano"

		' Subtracting 1 turns the language number into the button index, so xLG_PG must be 1 to 6.
		optLg.Item(CShort(PELSAZO1.xLG_PG - 1)).Checked = True

		cmdOk.Text = "OK"
		cmdEsc.Text = "[Esc]"
	End Sub

	Private Sub optLgPG_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optLg.CheckedChanged
		Dim Index As Short = optLg.GetIndex(CType(eventSender, RadioButton))
		With CType(eventSender, RadioButton)
			If .Checked Then
				' Adding 1 maps the button index back to the flag numbering.
				picFlag.Image = imgFlags.Images.Item(Index + 1)
			End If
		End With
	End Sub

#End Region 'STUP1

End Class
