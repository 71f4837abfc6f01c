' Declares the native entry points of gdbridge.dll, which pass JSON text through StringBuilder
' buffers and report incoming messages through a GdlCallback. It also has a helper that reads
' eventId and jobId from a message, and one that creates the MySQL table gdsenddata when a schema
' lookup finds nothing for it.
Imports MySql.Data.MySqlClient
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports pelnodexModCommon.modCommon

Module modGDApi
    Public Delegate Sub fntextboxdisplay(ByVal json As String)
    ''' <summary>
    ''' With Ansi marshaling, StringBuilder text crosses as single-byte characters. The caller must
    ''' keep the callback delegate referenced for as long as the DLL can call it, or the garbage
    ''' collector may collect it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_init _
    ( _
        ByVal nchartcode As UInteger, _
        ByVal phospitalcode As System.Text.StringBuilder, _
        ByVal ninittype As UInteger, _
        ByVal cb As GdlCallback _
    ) As Integer
    End Function
    ''' <summary>
    ''' The message arrives as an unmanaged pointer plus a length, not a managed string, so a
    ''' handler must marshal the text itself.
    ''' </summary>
    Public Delegate Function GdlCallback _
    ( _
        ByVal pjson As IntPtr, _
        ByVal nlen As UInteger _
    ) As Integer
    ''' <summary>
    ''' Returns a raw pointer, not text. The caller has to read any reply from that pointer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_sendrequest _
    ( _
        ByVal pjson As System.Text.StringBuilder, _
        ByVal nlen As UInteger _
    ) As IntPtr
    End Function
    ''' <summary>
    ''' pret is an output buffer and nretlen is ByRef, so the DLL can report the length it wrote.
    ''' Both lengths are UInt16, which caps them at 65535.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_sendrequestparam _
    ( _
        ByVal pjson As System.Text.StringBuilder, _
        ByVal nlen As UInt16, _
        ByVal pret As System.Text.StringBuilder, _
        ByRef nretlen As UInt16 _
    ) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_sendresponse _
    ( _
        ByVal pjson As System.Text.StringBuilder, _
        ByVal nlen As UInteger _
    ) As UInteger
    End Function

    ''' <summary>
    ''' nlen is ByRef, so it passes pid's capacity in and lets the DLL write back a length.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_getjobid _
    ( _
        ByVal pid As System.Text.StringBuilder, _
        ByRef nlen As UInteger _
    ) As UInteger
    End Function

    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_getrequestmessage _
    ( _
        ByVal pjson As System.Text.StringBuilder, _
        ByVal nlen As UInteger _
    ) As UInteger
    End Function

    ''' <summary>
    ''' Writes the message text for uncode into pstring, whose capacity the caller gives in nlen.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdbridge.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function gdl_geterrorstring _
    ( _
        ByVal uncode As Integer, _
        ByVal pstring As System.Text.StringBuilder, _
        ByVal nlen As Integer _
    ) As Integer
    End Function
    ''' <summary>
    ''' JObject.Parse throws on malformed JSON. The eventId string is turned into the Integer result
    ''' by VB conversion, so "3" returns 3 and a non-numeric value throws. jobid receives the jobId
    ''' text through the ByRef parameter.
    ''' </summary>
    Friend Function ReadEventId(ByVal json As String, ByRef jobid As String) As Integer
        Dim m_Json As JObject = JObject.Parse(json)

        Dim eventId As String = m_Json.SelectToken("eventId")
        jobid = m_Json.SelectToken("jobId")

        Return eventId
    End Function
    Public Sub GDsendDataCreate()
        Dim sql As String
        ' The name is placed inside quoted SQL literals, so backslashes are doubled and quotes
        ' escaped; for example a\b becomes a\\b.
        Dim dbName As String = Replace(Replace(WSREC.DBDir, "\", "\\"), "'", "''")
        ' Column rows and index rows are unioned, but only the row count is used: zero rows means
        ' the table is absent in that schema.
        sql = " SELECT * FROM ( "
        sql += " SELECT COLUMN_NAME 필드명, COLUMN_TYPE 타입, '' AS 인덱스명 "
        sql += " FROM INFORMATION_SCHEMA.COLUMNS "
        sql += " WHERE TABLE_SCHEMA = '" & dbName & "' AND TABLE_NAME = 'gdsenddata' "
        sql += " UNION ALL "
        sql += " SELECT COLUMN_NAME, '', IFNULL(INDEX_NAME, '') "
        sql += " FROM INFORMATION_SCHEMA.STATISTICS "
        sql += " WHERE TABLE_SCHEMA = '" & dbName & "' AND TABLE_NAME = 'gdsenddata') SchemaInfo "

        Dim RecS = My_SELECT(myCon, sql, WSREC.DBDir)
        If RecS.Rows.Count = 0 Then
            ' Only gdsd_sendconfirm has a default ('0'), so every insert must supply all other
            ' columns. The primary key pairs the auto-increment column with gdsd_ymd. Aria with
            ' Transactional=0 is a MariaDB engine setting.
            sql = " CREATE TABLE gdsenddata ( 
                 gdsd_auto INTEGER NOT NULL AUTO_INCREMENT,
                 gdsd_gubun INTEGER NOT NULL, 
                 gdsd_jupsuid VARCHAR(30) NOT NULL,
                 gdsd_chart VARCHAR(8) NOT NULL, 
                 gdsd_jinchal VARCHAR(3) NOT NULL, 
                 gdsd_ymd VARCHAR(8) NOT NULL, 
                 gdsd_jtime VARCHAR(6) NOT NULL, 
                 gdsd_status VARCHAR(5) NOT NULL, 
                 gdsd_sendconfirm VARCHAR(2) NOT NULL DEFAULT '0', 
                 gdsd_etc1 VARCHAR(50) NOT NULL, 
                 gdsd_etc2 VARCHAR(50) NOT NULL,
                 gdsd_etc3 VARCHAR(50) NOT NULL,
                 gdsd_etc4 VARCHAR(50) NOT NULL,
                 gdsd_etc5 VARCHAR(50) NOT NULL,
                 PRIMARY KEY(gdsd_auto, gdsd_ymd), 
                 INDEX gdsdindex1(gdsd_jtime))       
                 ENGINE=Aria, Row_Format=Page, Transactional=0 "
            ' An existing table is left unchanged, even if its columns differ from this
            ' definition.
            My_EXECUTE(myCon, sql, WSREC.DBDir)
        End If
    End Sub


End Module
