' Stand-in for the chart program's common module (pelnodexModCommon.modCommon), which selriNia
' runs beside and does not ship. Only the members selriNia calls are here. The settings come from
' modCommon.ini beside the program: plain key=value lines, # starts a comment.
Imports System.IO
Imports System.Reflection
Imports MySql.Data.MySqlClient

Namespace pelnodexModCommon

    ''' <summary>The chart program's station settings that selriNia reads.</summary>
    Public Class WSRECType
        Public DdocdocUsePC As String
        Public AutoRegist As String
        Public ARinterlockP As String
        Public DBDir As String
        Public ARSaup As String
        Public ARykjupsu As String
        Public Setup61 As String
        Public Setup237 As String
    End Class

    ''' <summary>One business site of the clinic; its number is the index in WKSREC.</summary>
    Public Structure WKSRECType
        Public Yoyangno As String
    End Structure

    Public Module modCommon
        Public myCon As MySqlConnection
        Public WSREC As New WSRECType
        Public WKSREC(99) As WKSRECType
        Public BasePath As String
        ''' <summary>The key the chart program's own SQL encrypts resident numbers with.</summary>
        Private Const AesKey As String = "YOUR_AES_KEY"

        Sub New()
            Dim settings As New Dictionary(Of String, String)
            For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "modCommon.ini"))
                Dim eq = line.IndexOf("="c)
                If eq > 0 AndAlso Not line.StartsWith("#") Then settings(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
            For Each field As FieldInfo In GetType(WSRECType).GetFields()
                field.SetValue(WSREC, settings(field.Name))
            Next
            WKSREC(CInt(WSREC.ARSaup)).Yoyangno = settings("Yoyangno")
            BasePath = settings("BasePath")
            myCon = New MySqlConnection(settings("ConnectionString"))
        End Sub

        Public Function My_SELECT(con As MySqlConnection, sql As String, db As String) As DataTable
            Return Fill(Command(con, sql, db))
        End Function

        Private Function Fill(cmd As MySqlCommand) As DataTable
            Dim table As New DataTable
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Sub My_EXECUTE(con As MySqlConnection, sql As String, db As String)
            Command(con, sql, db).ExecuteNonQuery()
        End Sub

        ''' <summary>The connection is opened from the settings when it is not open.</summary>
        Friend Function Command(con As MySqlConnection, sql As String, db As String, ParamArray values() As Object) As MySqlCommand
            If con.State <> ConnectionState.Open Then con.Open()
            con.ChangeDatabase(db)
            Dim cmd As New MySqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        ''' <summary>icon is the chart program's own icon number; the stand-in shows no icon.</summary>
        Public Function Msg(text As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional icon As Integer = 0, Optional caption As String = "") As DialogResult
            Return MessageBox.Show(text, caption, buttons)
        End Function

        ''' <summary>The SELECT item that decrypts an encrypted column as text under the alias.</summary>
        Public Function Decryptsql(column As String, aliasName As String) As String
            Return String.Format("CAST(aes_decrypt(unhex({0}), '{1}') AS CHAR) {2}", column, AesKey, aliasName)
        End Function

        ''' <summary>An empty key means the value was already decrypted in the database.</summary>
        Public Function DecryptValue(value As String, key As String) As String
            If key = "" Then Return value
            Return Command(myCon, "SELECT CAST(aes_decrypt(unhex(@p0), @p1) AS CHAR)", WSREC.DBDir, value, key).ExecuteScalar() & ""
        End Function

        ''' <summary>
        ''' The room's name on ymd; its doctor's name and licence number come back through the ByRef
        ''' arguments. etc1 and etc2 are left as they are.
        ''' </summary>
        Public Function jinchalMyungSeek2(room As String, ymd As String, ByRef doctorName As String, ByRef etc1 As String, ByRef doctorCode As String, ByRef etc2 As String) As String
            Dim table = Fill(Command(myCon, "SELECT doctor_myung, doctor_name, doctor_meonheo FROM doctor
                     WHERE doctor_code = @p0 AND doctor_ymd <= @p1 AND (doctor_jungji = '' OR doctor_jungji >= @p1)
                     ORDER BY doctor_ymd DESC", WSREC.DBDir, room, ymd))
            If table.Rows.Count = 0 Then Return ""
            doctorName = table.Rows(0)("doctor_name")
            doctorCode = table.Rows(0)("doctor_meonheo")
            Return table.Rows(0)("doctor_myung")
        End Function

        ''' <summary>The department's name; kt codes are "16" and the two-digit department.</summary>
        Public Function KwamokNameSeek(con As MySqlConnection, kwamok As String) As String
            Return Command(con, "SELECT kt_myung FROM kt WHERE kt_code = CONCAT('16', @p0)", WSREC.DBDir, kwamok).ExecuteScalar() & ""
        End Function

        ''' <summary>
        ''' The age on ymd (yyyyMMdd) worked out of a resident number (yyMMdd, then a digit for the
        ''' century and sex); sex comes back as M or F. Both are empty for a number missing or too short.
        ''' </summary>
        Public Function NaiGaesan2(ymd As String, jumin As String, ByRef sex As String) As String
            Dim digits As String = Replace(jumin & "", "-", "") & ""
            If digits.Length < 7 OrElse Not IsNumeric(Left(digits, 7)) Then
                sex = ""
                Return ""
            End If
            Dim gender = CInt(Mid(digits, 7, 1))
            Dim century = If(gender = 9 OrElse gender = 0, 1800, If(gender <= 2 OrElse gender = 5 OrElse gender = 6, 1900, 2000))
            sex = If(gender Mod 2 = 1, "M", "F")
            Dim age = CInt(Left(ymd, 4)) - century - CInt(Left(digits, 2))
            If Mid(ymd, 5, 4) < Mid(digits, 3, 4) Then age -= 1
            Return CStr(age)
        End Function
    End Module

    ''' <summary>The chart program's server settings: imported by selriNia, none of it used.</summary>
    Public Module modSeverSet
    End Module

End Namespace

Namespace pelnodexVarSetup
    ''' <summary>Stand-in for the chart program's user settings; selriNia uses no member.</summary>
    Public Class clsVarSetup
        Public Class userRecord
        End Class
    End Class
End Namespace
