' A COM-visible Windows Forms dialog that lets an administrator connect to a SQL Server and create
' server logins. It can create one SQL-authenticated login from the text boxes, a batch of them
' from a semicolon-separated CSV file, or a Windows-authenticated login for a domain user or
' group. The connection lives in _cnn, which is set by btnSrvCnn_Click through clsLogIn or from
' outside through cnn. Every create and list call hands it to the single clsSqlSrvMgmt instance,
' and each ThreeStateReturnEnum result is turned into a message box.
Imports System.Data.SqlClient
Imports IXLAROBaseLib

<Microsoft.VisualBasic.ComClass()> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class frmLogin

	'   objects
	Private _cnn As SqlClient.SqlConnection = Nothing
	Private _LogIn As clsLogIn = Nothing
	''' <summary>
	''' Created with the form and reused for every create and list call.
	''' </summary>
	Private _SqlMgmt As New clsSqlSrvMgmt()

	''' <summary>
	''' Assigning here only stores the connection; the hint label follows on the next Shown event or
	''' DisplayAdminLoginInfo call, and the create buttons are not toggled.
	''' </summary>
	Public Property cnn() As SqlClient.SqlConnection
		Get
			Return _cnn
		End Get
		Set(ByVal value As SqlClient.SqlConnection)
			_cnn = value
		End Set
	End Property


	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		' The current account appears as Domain\User, and the Windows login box is prefilled with
		' just the domain prefix.
		txtCurWinUser.Text = System.Environment.UserDomainName & "\" & System.Environment.UserName
		txtWinAuthUserName.Text = System.Environment.UserDomainName & "\"

		'   Tooltips setzen
		ToolTip1.SetToolTip(btnCreateLoginsFromListForSqlSrvAuth, "Einlesen einer CSV-Datei-Liste von Usern und Passwörtern." & vbNewLine _
																					 & "Aufbau: 1. Spalte = LogInName, 2. Spalte = Passwort (Trennzeichen = ;). Weitere Spalten werden ignoriert. Erste Zeile = Header" & vbNewLine _
				                                                                     & "LogInName;Password" & vbNewLine _
																					 & """User-A"";""PwdA""" & vbNewLine _
																					 & """User-B"";""PwdB""")

		' Called after the controls are filled so that Load handlers already see these values.
		MyBase.OnLoad(e)                                'Load()-Event auslösen
	End Sub

	Private Sub btnCreateLoginForSqlSrvAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreateLoginForSqlSrvAuth.Click
		Dim Rslt As ThreeStateReturnEnum
		Dim StrErrMsg As String

		'   Minimalcheck
		If clsToolsDiv.IsAnyValueFromList("", _
							txtSqlSrvLoginName.Text.Trim, _
							txtSqlSrvLoginPwd.Text.Trim) Then
			MsgBox("Bitte zunächst Login-Name und Kennwort angeben!")
			Exit Sub
		End If

		' Mixed-mode login with default database [master] and language [Deutsch]. The policy and
		' expiration flags come from the two check boxes.
		Rslt = _SqlMgmt.CreateLogin(cnn, _
									clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, _
									txtSqlSrvLoginName.Text.Trim, _
				                    txtSqlSrvLoginPwd.Text.Trim, _
									"[master]", _
									"[Deutsch]", _
									cbxPwdCheckPolicy.Checked, _
									cbxPwdCheckExpiration.Checked, _
									False)

		StrErrMsg = ""
		' OK and Failed get their own texts, and Cancel is reported as an already existing login.
		Select Case Rslt
			Case ThreeStateReturnEnum.OK
				StrErrMsg = "OK Login angelegt"

			Case ThreeStateReturnEnum.Cancel
				StrErrMsg = "Login ist bereits vorhanden" & vbNewLine _
						  & txtSqlSrvLoginName.Text.Trim

			Case ThreeStateReturnEnum.Failed
				StrErrMsg = "FEHLER" & vbNewLine _
						  & "Login konnte NICHT angelegt werden" & vbNewLine _
						  & txtSqlSrvLoginName.Text.Trim
		End Select

		' Any non-empty string compares greater than "", so a box appears only when one of the
		' three cases above matched.
		If StrErrMsg > "" Then
			MsgBox(StrErrMsg)
		End If

	End Sub

	Private Sub btnCreateLoginsFromListForSqlSrvAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreateLoginsFromListForSqlSrvAuth.Click
		Dim intCnt As Integer

		Try
			Dim StrFn As String
			intCnt = 0
			StrFn = ""

			'   CSV-Datei einlesen und LogIns anlegen
			'   Aufbau: 1. Spalte = LogInName, 2. Spalte = Passwort (Trennzeichen = ;). Weitere Spalten werden ignoriert. Erste Zeile = Header

			'   CSV-Datei auswählen
			Dim ofdlg As New OpenFileDialog

			ofdlg.DefaultExt = ".csv"
			ofdlg.Filter = "CSV-Files|*.csv|all Files|*.*"
			' The Personal special folder, which is the user's documents folder.
			ofdlg.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

			'   Dialog starten
			If Not ofdlg.ShowDialog() = DialogResult.OK Then
				Exit Sub
			End If

			StrFn = ofdlg.FileName

			'   Einlesen
			Dim StrTmp As String
			StrTmp = ""

			StrTmp = My.Computer.FileSystem.ReadAllText(StrFn)

			Dim StrLine As String
			StrLine = ""

			Dim lArrayLines() As String
			' Splits on CR+LF and drops empty entries, so blank lines vanish before the header is
			' skipped and before the total is counted.
			lArrayLines = StrTmp.Split(New String() {vbNewLine.ToString()}, StringSplitOptions.RemoveEmptyEntries)

			Dim lArrayLinesCsv() As String
			Dim strUserName As String
			Dim strPwd As String
			Dim i As Integer

			strUserName = ""
			strPwd = ""

			'   die Zeilen werden ab der zweiten Zeile bearbeitet (i = 1)
			For i = 1 To lArrayLines.Length - 1
				StrLine = lArrayLines(i)

				'   leere Zeile oder Zeile ohne Trennzeichen überspringen
				If StrLine.Trim() = "" OrElse Not StrLine.Contains(";") = True Then
					Continue For
				End If

				'   Spalten trennen
				lArrayLinesCsv = clsString.SplitCSVLineToValues(StrLine, ";", True, True, "utf-8", Nothing)

				'   extrahieren der Spalten
				strUserName = lArrayLinesCsv(0).Trim(New Char() {""""c})
				strPwd = lArrayLinesCsv(1).Trim(New Char() {""""c})

				'   ohne Username kein SqlLogin
				If String.IsNullOrEmpty(strUserName) OrElse String.IsNullOrEmpty(strPwd) Then
					Continue For
				End If

				Dim eRslt As ThreeStateReturnEnum
				' The batch always checks the password policy and never the expiration, whatever
				' the check boxes say.
				eRslt = _SqlMgmt.CreateLogin(cnn, _
									clsSqlSrvMgmt.SqlSrvAuthMethod.MixedMode, _
									strUserName.Trim(), _
									strPwd.Trim(), _
									"[master]", _
									"[Deutsch]", _
									True, _
									False, _
									False)
				' Only OK counts, so existing logins (Cancel) and failures are not added.
				If eRslt = ThreeStateReturnEnum.OK Then
					intCnt += 1
				End If

			Next

			'   das wars
			MsgBox(intCnt.ToString + "/" + (lArrayLines.Length - 1).ToString + " LogIns wurden aus der Liste angelegt.")

		Catch ex As Exception
			' Any exception, for example from reading the file or from a row that yields fewer
			' than two values, ends the loop. Logins already created stay on the server, and no
			' count message is shown.
			clsErrHandler.DisplayError(ex, _
										"", _
										clsErrHandler.ExHandlingModeEnum.ErrBoxDisplay, _
										clsEnums.OkProtectionLevelEnum.Standard, _
										"", _
										"Error-Display", _
										True)

		End Try

	End Sub

	Private Sub btnCreateLoginForWindowsAuth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreateLoginForWindowsAuth.Click
		Dim Rslt As ThreeStateReturnEnum
		Dim StrErrMsg As String
		Dim StrWinAuthUser As String

		'   Minimalcheck
		StrWinAuthUser = txtWinAuthUserName.Text.Trim()
		If String.IsNullOrEmpty(StrWinAuthUser) Then
			MsgBox("Bitte zunächst den Benutzer- oder Gruppen-Namen eingeben!")
			Exit Sub
		End If

		' The "Domain\" text prefilled in OnLoad alone has no name after the "\" and is refused.
		If Not StrWinAuthUser.Contains("\") OrElse StrWinAuthUser.EndsWith("\") Then
			MsgBox("Benutzer- oder Gruppen-Namen im Format 'Domäne\Benuter(Gruppen)Name' eingeben!")
			Exit Sub
		End If

		' A Windows login takes no password, so an empty string is passed. Policy is on,
		' expiration off.
		Rslt = _SqlMgmt.CreateLogin(cnn, _
									clsSqlSrvMgmt.SqlSrvAuthMethod.Windows, _
									StrWinAuthUser, _
									"", _
									"[master]", _
									"[Deutsch]", _
									True, _
									False, _
									False)
		StrErrMsg = ""
		Select Case Rslt
			Case ThreeStateReturnEnum.OK
				StrErrMsg = "OK Login angelegt"

			Case ThreeStateReturnEnum.Cancel
				StrErrMsg = "Login ist bereits vorhanden" & vbNewLine _
						  & StrWinAuthUser

			Case ThreeStateReturnEnum.Failed
				StrErrMsg = "FEHLER" & vbNewLine _
						  & "Login konnte NICHT angelegt werden" & vbNewLine _
						  & StrWinAuthUser
		End Select

		If StrErrMsg > "" Then
			MsgBox(StrErrMsg)
		End If

	End Sub

	''' <summary>
	''' Sets the hint text when there is no connection; otherwise the label is cleared.
	''' </summary>
	Public Sub DisplayAdminLoginInfo()
		'   Wenn keine Admin-Conn. vorhanaden ist, dann einen Text einblenden
		If _cnn Is Nothing Then
			Me.lblAdminLoginInfo.Text = "Bitte zunächst als berechtigter Admin anmelden."
			Exit Sub
		End If
		Me.lblAdminLoginInfo.Text = ""
	End Sub

	Private Sub btnShowPwdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowPwdClear.Click
		' Nothing converts to Chr(0), which makes the text box show the password in plain text.
		' Pressing again restores the asterisk mask.
		If txtSqlSrvLoginPwd.PasswordChar = "*" Then
			txtSqlSrvLoginPwd.PasswordChar = Nothing
		Else
			txtSqlSrvLoginPwd.PasswordChar = "*"
		End If
	End Sub

	Private Sub btnShowSqlSrvLogins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowSqlSrvLogins.Click
		Dim objData As DataTable

		'   Liste holen
		objData = _SqlMgmt.GetLoginList(cnn)

		' The returned table is shown in a viewer from IXLAROBaseLib, with column widths kept
		' between 50 and 200.
		Dim ObjDataViewer As New IXLAROBaseLib.frmDataViewer()
		ObjDataViewer.lblInfoText.Text = "SQL-Server-Logins"
		ObjDataViewer.SetDataGridDataSource(objData, clsEnums.ShowFormMode.ShowAsDialog)
		clsDataGrid.AutoResizeColumsOnMinMaxWidth(ObjDataViewer.dgv1, DataGridViewAutoSizeColumnMode.AllCells, 50, 200)
	End Sub

	Private Sub btnSrvCnn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrvCnn.Click
		Try
			_LogIn = New clsLogIn()
			' Every path below replaces the existing connection, so it is closed.
			If Not _cnn Is Nothing Then _cnn.Close()
			' Opens the login dialog in SQL-authentication mode, asking for server (with port),
			' name and password.
			_LogIn.ShowLogInDlg("SQL-Server-Login" & vbNewLine _
								  & "Server (mit Port), Name, Kennwort", _
							 "", "", False, clsLogIn.AuthentModeEnum.SqlAuth, True)
			' Every branch except a confirmed dialog with a server address and a passing
			' connection test leaves _cnn set to Nothing.
			If _LogIn.DlgResult = clsEnums.DialogResultEnum.Ok Then
				If String.IsNullOrEmpty(_LogIn.ServerAddress) Then
					MsgBox("Sie müssen im LogIn-Dialog den SQL-Server angeben!")
					_cnn = Nothing

				'   Login OK?
				ElseIf _LogIn.TestLoginIsValidByConnection Then
					'   Verbindung aufbauen
					_cnn = _LogIn.CreateConnectionSql()

				Else
					_cnn = Nothing
				End If

			Else
				_cnn = Nothing
			End If

			' Both single-login buttons follow whether a connection now exists, and the label is
			' refreshed to match.
			btnCreateLoginForSqlSrvAuth.Enabled = (Not _cnn Is Nothing)
			btnCreateLoginForWindowsAuth.Enabled = (Not _cnn Is Nothing)
			DisplayAdminLoginInfo()

		Catch ex As Exception
			clsErrHandler.DisplayError(ex)

		End Try

	End Sub

	''' <summary>
	''' Sets the hint label once the form first appears, covering a connection assigned through cnn
	''' before showing.
	''' </summary>
	Private Sub frmLogin_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
		DisplayAdminLoginInfo()
	End Sub

	''' <summary>
	''' COM-kompatible Methodendeklaration
	''' </summary>
	Public Sub Show()
		MyBase.Show()
	End Sub

	''' <summary>
	''' Shows the form modally, and the DialogResult is not handed back to the caller.
	''' </summary>
	Public Sub ShowDialog()
		MyBase.ShowDialog()
	End Sub

	Public Sub Close()
		MyBase.Close()
	End Sub

	Public Sub Hide()
		MyBase.Hide()
	End Sub

	Private Sub btnOpen_Compmgmt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen_Compmgmt.Click
		Try
			' Opens the Computer Management console through the shell. A start failure is shown in
			' an error box.
			Process.Start("compmgmt.msc")

		Catch ex As Exception
			clsErrHandler.DisplayError(ex, _
										"", _
										clsErrHandler.ExHandlingModeEnum.ErrBoxDisplay, _
										clsEnums.OkProtectionLevelEnum.Standard, _
										"", _
										"Error-Display", _
										True)

		End Try
	End Sub

	Private Sub btnOpenADMgmt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenADMgmt.Click
		Try
			' Opens Active Directory Users and Computers. The text passed to the error box
			' explains that it needs a real domain.
			Process.Start("dsa.msc")

		Catch ex As Exception
			clsErrHandler.DisplayError(ex, _
										"Die AD-Verwaltng ist nur in einer (echten) Domäne verfügbar und wird typischerweise über den Domain-Controller-Computer bedient.", _
										clsErrHandler.ExHandlingModeEnum.ErrBoxDisplay, _
										clsEnums.OkProtectionLevelEnum.Standard, _
										"", _
										"Error-Display", _
										True)

		End Try
	End Sub

	''' <summary>
	''' Together with the handler below this keeps one rule: expiration can only be checked while
	''' policy is checked. Unchecking policy clears expiration.
	''' </summary>
	Private Sub cbxPwdCheckPolicy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxPwdCheckPolicy.CheckedChanged
		If Not cbxPwdCheckPolicy.Checked Then
			cbxPwdCheckExpiration.Checked = False
		End If
	End Sub

	Private Sub cbxPwdCheckExpiration_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxPwdCheckExpiration.CheckedChanged
		' Setting Checked here raises the policy handler, which does nothing because policy is now
		' checked, so the two handlers cannot loop.
		If cbxPwdCheckExpiration.Checked Then
			'   Wenn das Passwortalter geprüft werden soll, dann muss auch die Richtlinie eingeschäalten sein
			cbxPwdCheckPolicy.Checked = True
		End If
	End Sub
End Class
