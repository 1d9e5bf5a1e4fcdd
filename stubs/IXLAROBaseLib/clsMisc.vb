' Stand-in (replacement) for the maker's base library: small helper classes (password hash, WinForms,
' NULL handling, dates, files, environment).

Public Class clsPWD
    ''' <summary>True if the lower-case hex MD5 of the password's UTF-8 bytes equals strMD5Hex (ignoring case).</summary>
    Public Function CheckPwdMatchesMD5(strPwd As String, strMD5Hex As String) As Boolean
        Using md5 = Security.Cryptography.MD5.Create()
            Dim strHex = String.Concat(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(strPwd)).Select(Function(b) b.ToString("x2")))
            Return strHex.Equals(strMD5Hex, StringComparison.OrdinalIgnoreCase)
        End Using
    End Function
End Class

Public Class clsWinFrm
    Public Enum ListViewusageMode
        Standard = 0
        NoScrollBar = 1
    End Enum

    Public Shared Function CheckBoxCheckStateToBooleanThreeState(cbx As CheckBox) As BooleanThreeStateEnum
        Select Case cbx.CheckState
            Case CheckState.Checked : Return BooleanThreeStateEnum.True
            Case CheckState.Unchecked : Return BooleanThreeStateEnum.False
            Case Else : Return BooleanThreeStateEnum.Unknown
        End Select
    End Function
End Class

Public Class clsNullAndNothing
    ''' <summary>objDefault for Nothing or DBNull, else the value itself.</summary>
    Public Shared Function DBNull2Value(objValue As Object, objDefault As Object) As Object
        Return If(objValue Is Nothing OrElse IsDBNull(objValue), objDefault, objValue)
    End Function

    Public Shared Function BooleanThreeStateToBoolean(e3s As BooleanThreeStateEnum, Optional blnIfUnknown As Boolean = False) As Boolean
        Return If(e3s = BooleanThreeStateEnum.Unknown, blnIfUnknown, e3s = BooleanThreeStateEnum.True)
    End Function
End Class

Public Class clsDateTime
    ''' <summary>True for Nothing, DBNull and Date.MinValue, and for the placeholder dates 1900-01-01 (SQL Server's
    ''' zero date, if bln1900IsSpec) and 1899-12-30 (OLE zero date, if blnOADateZeroIsSpec).</summary>
    Public Shared Function DateTimeIsSpecValueOrNothing(objDate As Object, Optional bln1900IsSpec As Boolean = True, Optional blnOADateZeroIsSpec As Boolean = True) As Boolean
        If objDate Is Nothing OrElse IsDBNull(objDate) Then Return True
        Dim dtm As Date = CDate(objDate)
        Return dtm = Date.MinValue OrElse (bln1900IsSpec AndAlso dtm = #1/1/1900#) OrElse (blnOADateZeroIsSpec AndAlso dtm = #12/30/1899#)
    End Function
End Class

Public Class clsIO
    ''' <summary>The value is the power of 1024.</summary>
    Public Enum FileSizeUnitEnum
        MegaBytes = 2
    End Enum

    Public Function GetFileSizeInUnit(strFileFullPath As String, eUnit As FileSizeUnitEnum, Optional intDecimals As Integer = 2) As Double
        Return Math.Round(New IO.FileInfo(strFileFullPath).Length / 1024 ^ eUnit, intDecimals)
    End Function
End Class

Public Class clsEnvironmet
    Public Shared Function GetUserDomainName() As String
        Return Environment.UserDomainName
    End Function

    Public Shared Function GetUserName() As String
        Return Environment.UserName
    End Function
End Class
