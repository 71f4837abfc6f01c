' Translates department codes in both directions between two numbering schemes: deptCodeToGoodoc
' takes a four-digit code beginning with 16 and returns a shorter code, and deptCodeToChart does
' the reverse. Both are fixed lookups with no shared state, so they can be called in any order.
' Every pair matches in both directions except where two four-digit codes share one short code,
' and a code absent from a table yields Nothing.
Imports MySql.Data.MySqlClient

Partial Public Class clsGDbroker
    ''' <summary>
    ''' Matching is exact on the whole string, so an input with spaces or leading zeros falls
    ''' through to the Nothing return; for example "1604" returns "12".
    ''' </summary>
    Function deptCodeToGoodoc(ktcode As String) As String
        Select Case ktcode
            Case "1601" : Return "7"
            Case "1602" : Return "25"
            Case "1603" : Return "21"
            Case "1604" : Return "12"
            Case "1605" : Return "11"
            Case "1606" : Return "19"
            Case "1607" : Return "27"
            Case "1608" : Return "16"
            Case "1609" : Return "23"
            Case "1610" : Return "15"
            Case "1611" : Return "8"
            Case "1612" : Return "17"
            Case "1613" : Return "10"
            Case "1614" : Return "9"
            Case "1615" : Return "13"
            Case "1616" : Return "28"
            Case "1617" : Return "71"
            Case "1618" : Return "44"
            Case "1619" : Return "43"
            Case "1620" : Return "35"
            Case "1621" : Return "26"
            Case "1622" : Return "32"
            Case "1623" : Return "14"
            Case "1624" : Return "33"
            Case "1625" : Return "45"
            Case "1655" : Return "51"
            Case "1626" : Return "36"
            Case "1680" : Return "57"
            ' Both "1680" and "1689" give "57", so here the mapping is many-to-one, and a round
            ' trip through deptCodeToChart turns "1689" into "1680".
            Case "1689" : Return "57"
            Case "1681" : Return "58"
            Case "1682" : Return "59"
            Case "1683" : Return "60"
            Case "1684" : Return "61"
            Case "1685" : Return "62"
            Case "1686" : Return "63"
            Case "1687" : Return "64"
            Case "1688" : Return "65"
            Case "1649" : Return "18"
            Case "1650" : Return "46"
            Case "1651" : Return "47"
            Case "1652" : Return "48"
            Case "1653" : Return "49"
            Case "1654" : Return "50"
            Case "1656" : Return "52"
            Case "1657" : Return "53"
            Case "1658" : Return "54"
            Case "1659" : Return "55"
            Case "1661" : Return "70"


        End Select
        ' Callers get Nothing rather than an exception for an unmapped code and must check for it
        ' before using the result.
        Return Nothing
    End Function
    ''' <summary>
    ''' Reverses deptCodeToGoodoc, for example "12" returns "1604", which maps forward to "12"
    ''' again.
    ''' </summary>
    Function deptCodeToChart(deptCode As String) As String
        Select Case deptCode
            Case "7" : Return "1601"
            Case "25" : Return "1602"
            Case "21" : Return "1603"
            Case "12" : Return "1604"
            Case "11" : Return "1605"
            Case "19" : Return "1606"
            Case "27" : Return "1607"
            Case "16" : Return "1608"
            Case "23" : Return "1609"
            Case "15" : Return "1610"
            Case "8" : Return "1611"
            Case "17" : Return "1612"
            Case "10" : Return "1613"
            Case "9" : Return "1614"
            Case "13" : Return "1615"
            Case "28" : Return "1616"
            Case "71" : Return "1617"
            Case "44" : Return "1618"
            Case "43" : Return "1619"
            Case "35" : Return "1620"
            Case "26" : Return "1621"
            Case "32" : Return "1622"
            Case "14" : Return "1623"
            Case "33" : Return "1624"
            Case "45" : Return "1625"
            Case "51" : Return "1655"
            Case "36" : Return "1626"
            ' "57" has only this reverse entry, so this function can never return "1689".
            Case "57" : Return "1680"
            Case "58" : Return "1681"
            Case "59" : Return "1682"
            Case "60" : Return "1683"
            Case "61" : Return "1684"
            Case "62" : Return "1685"
            Case "63" : Return "1686"
            Case "64" : Return "1687"
            Case "65" : Return "1688"

            Case "18" : Return "1649"
            Case "46" : Return "1650"
            Case "47" : Return "1651"
            Case "48" : Return "1652"
            Case "49" : Return "1653"
            Case "50" : Return "1654"
            Case "52" : Return "1656"
            Case "53" : Return "1657"
            Case "54" : Return "1658"
            Case "55" : Return "1659"
            Case "70" : Return "1661"

        End Select
        ' As in the forward lookup, an unknown or differently formatted code such as "07" returns
        ' Nothing.
        Return Nothing
    End Function

End Class
