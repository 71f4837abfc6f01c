''' <summary>
''' Declares only record structures with public fields and no methods, grouping patient details,
''' chart identifiers, department, doctor and room codes, job and event identifiers, and date-time
''' values kept as text. Each structure is a value type, so assigning one variable to another copies
''' every field, but array and Object fields copy only their reference and stay shared between the
''' copies. In a fresh instance, String, array and Object fields hold Nothing and numeric fields
''' hold 0, so calling a member on an unset String or array throws NullReferenceException. Several
''' structures repeat the same six chartReceptnResultId fields and the room, department and doctor
''' fields, yet as separate types they never convert into one another, so moving data between them
''' is done field by field.
''' </summary>
Module modGDStructure
    ''' <summary>
    ''' Holds three Integer counters and many String fields; every date-like field here is a String,
    ''' so any range check or date arithmetic has to parse it first.
    ''' </summary>
    Structure BhRecordData
        Dim auto As Integer             '첫 번째 순차번호 
        Dim chk As Integer              '전송체크 1:전송됨 0:전송확인필요 
        ''' <summary>
        ''' wjauto is an Integer like wj_auto in GoodocWjRecord, so the two can be assigned to each
        ''' other without conversion, though nothing in this module enforces a link between them.
        ''' </summary>
        Dim wjauto As Integer           '웹수진 테이블의 순차번호 
        Dim chart As String             '차트번호 
        Dim chymd As String             '수진일자 
        ''' <summary>
        ''' yuhyung is free text, so values other than the two codes named in its comment are
        ''' accepted as they are.
        ''' </summary>
        Dim yuhyung As String           '1. 통원(W) 2. 입원(H) 
        Dim saupkiho As String          '사업자 기호 
        Dim kwange As String            '관리구분 
        Dim piboname As String          '피보험자명 
        Dim pibojumin As String         '피보험자 주민번호 
        Dim jungno As String            '증번호 
        Dim jongbl As String            '종별 
        Dim upchemyung As String        '업체명 
        Dim sungkiho As String          '성기호 
        Dim sagoymd As String           '사고일자 
        Dim okymd As String             '자동승인일자 
        Dim username As String          '작성자 
        Dim acceptno As String          '접수번호 
        Dim vouchno As String           '전표번호 
        Dim comname As String
        Dim enctype As String
    End Structure

    ''' <summary>
    ''' Apart from the two leading Integer fields, every field is a String, including the amount
    ''' fields such as wj_jinchal and wj_xray, so totals need an explicit numeric conversion that
    ''' can fail on empty or non-numeric text.
    ''' </summary>
    Structure GoodocWjRecord
        Dim wj_auto As Integer          '첫 번째 순차번호 
        Dim wj_chk As Integer           '전송체크 1:전송됨 0:전송확인필요 
        Dim wj_chart As String          '차트번호 
        Dim wj_suname As String         '수진자명 
        Dim wj_csuname As String        '수진자 영문명 
        Dim wj_jumin As String          '주민번호 
        Dim wj_tel As String            '전화번호 
        Dim wj_post As String           '우편번호 
        Dim wj_bunji As String          '주소 
        Dim wj_gongje As String         '직장명 
        ''' <summary>
        ''' Comparing wj_fymd with wj_lymd as Strings orders them correctly only when both use the
        ''' same zero-padded digit layout, for example two 8-digit year-month-day strings; mixed
        ''' widths or separators make the text order wrong.
        ''' </summary>
        Dim wj_fymd As String           ''처음 내원한 날짜 
        Dim wj_lymd As String           ''마지막  내원한 날짜 
        Dim wj_chamgo As String         '주증상 및 특기사항 
        Dim wj_kwamok As String         '진료과목 
        Dim wj_jinchal As String        '진찰비 
        Dim wj_xray As String           '의료장비이용료 
        Dim wj_ibdc As String           '입원진료비 
        Dim wj_wedc As String           '외래진료비 
        Dim wj_mansung As String        '만성질환의 종류 
        Dim wj_username As String       '작성자 
        Dim wj_hptel As String          '핸드폰 
        Dim wj_email As String          '이메일 
        Dim wj_hanbang As String        '한방 
        Dim wj_etc1 As String           '비고1  2015.10.15 뽑고있음.  
        Dim wj_etc2 As String           '비고2 
        Dim wj_etc3 As String           '비고3 
        Dim wj_um As String             '파싱 정합성 
        Dim wj_black As String          '블랙리스트 
        Dim wj_memo As String           '특이사항 
        Dim wj_wekuk As String          '외국인 
        Dim wj_birthday As String       '생년월일 
        Dim wj_etc4 As String
        Dim wj_etc5 As String
        Dim wj_etc6 As String
        Dim wj_etc7 As String
        Dim wj_etc8 As String
        Dim wj_juso As String
        Dim wj_ptseq As String
        Dim wj_comname As String
        Dim wj_etc9 As String
        Dim wj_etc10 As String
        Dim wj_enctype As String
        Dim wj_sex As String
        Dim wj_etc14 As String
        Dim wj_etc15 As String
    End Structure
    ''' <summary>
    ''' Its fields match the first sixteen of GDSangTae and GoodocJinryoChange, and it adds only
    ''' jdTime.
    ''' </summary>
    Structure GDSequenceChg
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        ''' <summary>
        ''' receptionUpdateDto is typed Object, so it accepts any value and is read through late
        ''' binding or a cast; copying the structure copies only the reference, leaving both copies
        ''' pointing at the same object.
        ''' </summary>
        Dim receptionUpdateDto As Object
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim jdTime As String
    End Structure
    ''' <summary>
    ''' Both dates are Strings and nothing here keeps startDate at or before endDate.
    ''' </summary>
    Structure GDJinryoHistory
        Dim jobID As String
        Dim patntChartID As String
        Dim startDate As String
        Dim endDate As String
    End Structure
    ''' <summary>
    ''' Puts the status fields Code, Message and Result alongside patient fields in one value, with
    ''' blank lines separating the groups.
    ''' </summary>
    Structure GDuserRecord
        Dim eventId As String
        Dim jobID As String
        Dim CellPhone As String
        Dim regNum As String
        ''' <summary>
        ''' Code is UInteger, so it holds 0 to 4294967295 and no negative value; converting a
        ''' negative number into it raises OverflowException under Visual Basic's default overflow
        ''' checking.
        ''' </summary>
        Dim Code As UInteger
        Dim Message As String
        Dim Result As String
        Dim hospitalNo As String

        Dim patntChartID As String
        Dim patnName As String
        Dim patnRegNum As String
        Dim patnCellphone As String
        Dim sexdstn As String
        Dim brtdy As String
        Dim addr As String
        Dim addrDetail As String
        Dim zip As String

        Dim yuhyung As String
    End Structure
    ''' <summary>
    ''' A default instance has ChartCode 0 and HospitalID Nothing.
    ''' </summary>
    Structure GDChartRecord
        Dim ChartCode As Integer
        Dim HospitalID As String
    End Structure
    ''' <summary>
    ''' Holds patient fields and scheduling fields in one value; reserveDttm and receptnDttm are
    ''' separate Strings that can differ.
    ''' </summary>
    Structure GDYeyakRequest
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        Dim cellphone As String
        Dim regNum As String
        Dim name As String
        Dim sexdstn As String
        Dim brthdy As String
        Dim addr As String
        Dim addrDetail As String
        Dim zip As String
        Dim endpoint As String
        Dim eventId As String
        Dim path As String
        Dim gdid As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim reserveDttm As String
        Dim comPurposeList As String
        ''' <summary>
        ''' purposeCount is a separate Integer that nothing here ties to the lengths of purpose1,
        ''' purpose2 or purpose3, so whoever fills the structure keeps them consistent.
        ''' </summary>
        Dim purposeCount As Integer
        ''' <summary>
        ''' The purpose arrays start as Nothing and need ReDim or an assigned array before elements
        ''' are written; copying the structure copies only these array references, so writing
        ''' through one copy changes the other.
        ''' </summary>
        Dim purpose1() As String
        Dim purpose2() As String
        Dim purpose3() As String
        Dim etcPurpose As String
        Dim receptnDttm As String
        ''' <summary>
        ''' receptionAccept starts at 0 in a fresh instance, so an unset value cannot be told apart
        ''' from an explicit 0.
        ''' </summary>
        Dim receptionAccept As Integer
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
    End Structure
    ''' <summary>
    ''' Has the same fields as GDYeyakRequest except eventId, gdid, reserveDttm and receptionAccept,
    ''' and its purpose arrays share references on copy in the same way.
    ''' </summary>
    Structure GDJupsuRequest
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        Dim endpoint As String
        Dim cellphone As String
        Dim regNum As String
        Dim name As String
        Dim sexdstn As String
        Dim brthdy As String
        Dim addr As String
        Dim addrDetail As String
        Dim zip As String
        Dim path As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim comPurposeList As String
        Dim purposeCount As Integer
        Dim purpose1() As String
        Dim purpose2() As String
        Dim purpose3() As String
        Dim etcPurpose As String
        Dim receptnDttm As String
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
    End Structure
    ''' <summary>
    ''' Unlike GDJupsuCancelRQ, it carries an eventId but no patntChartId.
    ''' </summary>
    Structure GDYeyakCancel
        Dim eventId As String
        Dim JobId As String
        Dim hospitalNo As String
        Dim message As String
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim deptCode As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim deptNm As String
        Dim roomCode As String
        Dim roomNm As String
        Dim receptStatusChangeDttm As String
    End Structure

    ''' <summary>
    ''' Here purpose1, purpose2 and purpose3 are single Strings, not the String arrays of the same
    ''' names in GDYeyakRequest and GDJupsuRequest, so values passed between them have to be joined
    ''' or split.
    ''' </summary>
    Structure GDUntransmittedData
        Dim eventId As String
        Dim JobId As String
        Dim message As String
        ''' <summary>
        ''' currentLimit, currentOffset and total are independent Integers that start at 0; nothing
        ''' here keeps the offset below total.
        ''' </summary>
        Dim currentLimit As Integer
        Dim currentOffset As Integer
        Dim total As Integer
        Dim status As String
        Dim addr As String
        Dim addrDetail As String
        Dim birthdy As String
        Dim cellphone As String
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim comPurposeList As String
        Dim purpose1 As String
        Dim purpose2 As String
        Dim purpose3 As String
        Dim etcPurpose As String
        Dim hospitalId As String
        Dim hospitalNm As String
        Dim hospitalNo As String
        Dim deviceType As String
        Dim receptnDttm As String
        Dim deptCode As String
        Dim UDktCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim roomCode As String
        Dim roomNm As String
        Dim result As String
        Dim name As String
        Dim path As String
        Dim patntChartId As String
        Dim receptnResveId As String
        Dim regNum As String
        Dim reserveDttm As String
        Dim sexdstn As String
        Dim zip As String
    End Structure
    ''' <summary>
    ''' Contains every field of GDSequenceChg except jdTime, plus status, six new chart result IDs,
    ''' receptStatusChangeDttm and the two gdstChg fields.
    ''' </summary>
    Structure GDSangTae
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        Dim receptionUpdateDto As Object
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim status As String
        ''' <summary>
        ''' Each newchartReceptnResultIdN sits beside chartReceptnResultIdN in the same instance, so
        ''' an old and a new value travel together; nothing here requires them to differ.
        ''' </summary>
        Dim newchartReceptnResultId1 As String
        Dim newchartReceptnResultId2 As String
        Dim newchartReceptnResultId3 As String
        Dim newchartReceptnResultId4 As String
        Dim newchartReceptnResultId5 As String
        Dim newchartReceptnResultId6 As String
        Dim receptStatusChangeDttm As String

        ''' <summary>
        ''' gdstChgCode and gdstChgChart are plain Strings that stay Nothing unless set.
        ''' </summary>
        Dim gdstChgCode As String
        Dim gdstChgChart As String
    End Structure
    Structure GDJiryoInfo
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim roomCode As String
        Dim roomNm As String
    End Structure
    ''' <summary>
    ''' Repeats the first sixteen fields of GDSangTae plus status and adds roomChangeDttm, and its
    ''' receptionUpdateDto shares its reference on copy in the same way.
    ''' </summary>
    Structure GoodocJinryoChange
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        Dim receptionUpdateDto As Object
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim status As String
        Dim roomChangeDttm As String


    End Structure
    ''' <summary>
    ''' Carries patntChartId and message but no eventId, with the status-change time held as text in
    ''' receptStatusChangeDttm.
    ''' </summary>
    Structure GDJupsuCancelRQ
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        Dim message As String
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim receptStatusChangeDttm As String
    End Structure
    ''' <summary>
    ''' Includes sex, birth date and address fields but no name, regNum or cellphone, unlike
    ''' GDJupsuRequest, so those cannot be sent through this type.
    ''' </summary>
    Structure GDJupsuRequestCtG
        Dim JobId As String
        Dim hospitalNo As String
        Dim patntChartId As String
        Dim sexdstn As String
        Dim brthdy As String
        Dim addr As String
        Dim addrDetail As String
        Dim zip As String
        Dim chartReceptnResultId1 As String
        Dim chartReceptnResultId2 As String
        Dim chartReceptnResultId3 As String
        Dim chartReceptnResultId4 As String
        Dim chartReceptnResultId5 As String
        Dim chartReceptnResultId6 As String
        Dim roomCode As String
        Dim roomNm As String
        Dim deptCode As String
        Dim deptNm As String
        Dim doctrCode As String
        Dim doctrNm As String
        Dim receptnDttm As String
    End Structure
    ''' <summary>
    ''' The three array fields start as Nothing and nothing here ties their lengths together, so
    ''' code reading them at the same index has to check each array's bounds.
    ''' </summary>
    Structure GDnewonConfirm
        Dim JobId As String
        Dim hospitalNo As String
        ''' <summary>
        ''' reclnicOnly is a String rather than a Boolean, so any text is accepted and its meaning
        ''' depends on how callers compare it.
        ''' </summary>
        Dim reclnicOnly As String
        Dim chartReceptnResultId1 As String()
        Dim receptnResveId As String()
        Dim type As Integer()

    End Structure
    ''' <summary>
    ''' GDauto is the only numeric field; Ymd, jTime and Status are Strings, so jTime sorts
    ''' correctly as text only when zero-padded to six digits, e.g. 090500 sorts before 101500,
    ''' while 90500 would sort after it.
    ''' </summary>
    Structure GDsendData
        Dim GDauto As Integer
        Dim Gubun As String
        Dim JupsuId As String
        Dim Chart As String
        Dim Jinchal As String    '진료실
        Dim Ymd As String
        Dim jTime As String      'HHmmss
        Dim Status As String
        Dim SendConfirm As String
        Dim etc1 As String 'yjgubun
        Dim etc2 As String 'SpecificDate
        Dim etc3 As String 'reclnExamNm
        Dim etc4 As String 'reclnTreatmentNm
        Dim etc5 As String 'reclnExamCdJupsuId

    End Structure
End Module
