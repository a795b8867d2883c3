' Turns raw serial packets from several scale types into weights, and finds or creates lookup rows
' for product type, packaging and company type. Each label parser cuts the weight from a fixed
' window or a framed record and returns a string such as "N12.500 KG", or "" for a negative
' reading. The tare parsers return the number as a Single. FindCustomScaleWeight reads its
' delimiter sequences from htAppConfig and decodes them with ConvertCharArrayDecToString. Each
' database helper works on the caller's SqlConnection, and each find helper calls its matching
' insert when no row matches. Exceptions are logged through Logging.LogException and then
' swallowed, except in ProductGroup_Insert, which rethrows.
Imports System.Web.Services
Imports PCSComUtils.Common
Imports PCSComUtils.Common.BO
Imports PCSComUtils.PCSExc
Imports PCSServer
Imports PCSServer.Interface
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Common
Imports System.Data
Imports DataTransfer
Imports PCSComUtils.Admin.BO
Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml.Serialization
Imports System.Data.SqlTypes
Imports PCSComUtils.DataAccess.DAAccessor

Partial Public Class PCSWebServices
    Inherits System.Web.Services.WebService

#Region " Find Weight "


    ''' <summary>
    ''' Reads the weight from the 7 characters that start at position 3 (Mid is 1-based). For
    ''' example, "AB 12.500CD" gives " 12.500", then 12.5, then "N12.500 KG".
    ''' </summary>
    Public Function FindISHIDAWeight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            ' A packet shorter than 3 characters gives "", and IsNumeric("") is False. So a packet
            ' that can't be read becomes weight 0 and the label "N0.000 KG", not "".
            strWeight = Mid(strPacket, 3, 7)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            ' Only a negative number gives an empty label. Zero is still reported, and "###0.000"
            ' always prints three decimals, so 0.5 becomes "0.500".
            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindISHIDAWeight")
        End Try

        Return lblWeight

    End Function
    ''' <summary>
    ''' Handles a scale whose framing characters are set in configuration. It strips the
    ''' carton-scale delimiters first and then the bulk-scale ones, so one parser serves either
    ''' scale. It then filters the rest down to a signed decimal.
    ''' </summary>
    Public Function FindCustomScaleWeight(ByVal strPacket As String) As String
        Dim lblWeight As String = ""
        Try
            Dim strWeight As String
            Dim strWeightTemp As String

            Dim i As Integer
            Dim strStartChars As String
            Dim strEndChars As String
            Dim fWeight As Single
            Dim decTareValue As Decimal

            decTareValue = 0
            fWeight = 0

            'Weight String from Mettler Scale. It is differnt depending on the startup setting. 

            'Mettler 9 byte Format: CR LF +   9,537.0 kg CR LF 

            'NoCR NoNull setting: CR LF +   9,537.0 kg CR    (Contains Final Carriage Return) 

            'NoCR & NoNull setting: CR LF +   9,537.0 kg     (No Carriage Return) 


            If String.IsNullOrEmpty(htAppConfig("BoningRoomCartonScaleCustomStartChars")) Then

                strStartChars = ""

            Else

                ' Each setting is a comma-separated list of decimal character codes. For example,
                ' "13,10" decodes to CR followed by LF.
                strStartChars = ConvertCharArrayDecToString(Split(htAppConfig("BoningRoomCartonScaleCustomStartChars"), ","))

            End If

            If String.IsNullOrEmpty(htAppConfig("BoningRoomCartonScaleCustomEndChars")) Then

                strEndChars = ""

            Else

                strEndChars = ConvertCharArrayDecToString(Split(htAppConfig("BoningRoomCartonScaleCustomEndChars"), ","))

            End If

            ' Replace removes every copy of the whole sequence, not each character on its own. An
            ' empty find string leaves the packet unchanged, so a missing setting simply skips
            ' this step.
            strPacket = Replace(strPacket, strStartChars, "")

            strPacket = Replace(strPacket, strEndChars, "")

            If String.IsNullOrEmpty(htAppConfig("BoningRoomBulkScaleCustomStartChars")) Then

                strStartChars = ""

            Else

                strStartChars = ConvertCharArrayDecToString(Split(htAppConfig("BoningRoomBulkScaleCustomStartChars"), ","))

            End If

            If String.IsNullOrEmpty(htAppConfig("BoningRoomBulkScaleCustomEndChars")) Then

                strEndChars = ""

            Else

                strEndChars = ConvertCharArrayDecToString(Split(htAppConfig("BoningRoomBulkScaleCustomEndChars"), ","))

            End If

            ' The bulk-scale sequences are removed from what is left after the carton-scale pair
            ' has already been stripped.
            strPacket = Replace(strPacket, strStartChars, "")

            strPacket = Replace(strPacket, strEndChars, "")

            ' Trim removes only spaces. Any CR or LF that the configured sequences did not match
            ' is dropped later by the regex.
            strWeightTemp = Trim(strPacket)

            ' Keeps only word characters, '.', '@' and '-'. The loop below then keeps only digits,
            ' '.' and '-', so "+   9,537.0 kg" becomes "9537.0" and "-   2.5 kg" becomes "-2.5".
            Dim strWeightText As String = System.Text.RegularExpressions.Regex.Replace(strWeightTemp, "[^\w\.@-]", "")

            lblWeight = ""

            ' A '.' or '-' survives wherever it appears. A string such as "1.2.3" is therefore not
            ' numeric at the check below, and the weight falls to 0.
            For i = 1 To strWeightText.Length
                If IsNumeric(Mid(strWeightText, i, 1)) Then

                    lblWeight = lblWeight + Mid(strWeightText, i, 1)

                ElseIf (Mid(strWeightText, i, 1) = ".") Or (Mid(strWeightText, i, 1) = "-") Then
                    lblWeight = lblWeight + Mid(strWeightText, i, 1)
                End If
            Next

            strWeight = lblWeight
            lblWeight = ""

            ' If no digits survive, strWeight is "" and the weight becomes 0. The label is then
            ' "N0.000 KG" as long as the maximum-weight check passes.
            If IsNumeric(strWeight) Then

                fWeight = CSng(Trim(strWeight))

            Else

                fWeight = 0

            End If

            ' decTareValue is never changed from 0 here, so this test is in effect fWeight >= 0.
            If (fWeight - decTareValue) >= 0 Then
                ' When BoningRoomScaleMaxWeight is set, the formatted label is built only for
                ' weights at or below it; a heavier or negative weight gives "".
                If htAppConfig("BoningRoomScaleMaxWeight") <> "" Then

                    ' If the configured maximum is not numeric, CSng throws. The Catch logs it,
                    ' and the method returns "". For example, with a maximum of "50", a reading of
                    ' 9537.0 also returns "".
                    If fWeight <= CSng(htAppConfig("BoningRoomScaleMaxWeight")) Then
                        lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
                    End If

                Else

                    lblWeight = "N" + Format(fWeight, "###0.000") + " KG"

                End If

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindCustomScaleWeight")
        End Try

        Return lblWeight

    End Function

    ''' <summary>
    ''' Works the same way as FindISHIDAWeight, but the window is 8 characters from position 3, so
    ''' one more digit or sign position fits.
    ''' </summary>
    Public Function FindWDBRN1Weight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            strWeight = Mid(strPacket, 3, 8)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindWDBRN1Weight")
        End Try

        Return lblWeight

    End Function

    ''' <summary>
    ''' The window is 9 characters starting at position 4.
    ''' </summary>
    Public Function FindWDBRN2Weight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            strWeight = Mid(strPacket, 4, 9)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindWDBRN2Weight")
        End Try

        Return lblWeight

    End Function
    ''' <summary>
    ''' This parser is identical to FindWDBRN2Weight, including the window of 9 characters from
    ''' position 4.
    ''' </summary>
    Public Function FindWDBRN3Weight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            strWeight = Mid(strPacket, 4, 9)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindWDBRN3Weight")
        End Try

        Return lblWeight

    End Function

    ''' <summary>
    ''' The window is 8 characters starting at position 5.
    ''' </summary>
    Public Function FindWDBRN4Weight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            strWeight = Mid(strPacket, 5, 8)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindWDBRN4Weight")
        End Try

        Return lblWeight

    End Function
    ''' <summary>
    ''' This parser is identical to FindWDBRN1Weight, with 8 characters from position 3.
    ''' </summary>
    Public Function FindWDBRN5Weight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            strWeight = Mid(strPacket, 3, 8)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindWDBRN5Weight")
        End Try

        Return lblWeight

    End Function
    ''' <summary>
    ''' This parser is identical to FindISHIDAWeight, with 7 characters from position 3.
    ''' </summary>
    Public Function FindWDBRN6Weight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim fWeight As Single

            lblWeight = ""
            fWeight = 0

            strWeight = Mid(strPacket, 3, 7)
            If IsNumeric(strWeight) Then
                fWeight = CSng(Trim(strWeight))
            Else
                fWeight = 0
            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.000") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindWDBRN6Weight")
        End Try

        Return lblWeight

    End Function
    ''' <summary>
    ''' Looks for a frame that starts with Chr(2) and has Chr(3) exactly 31 characters later, and
    ''' takes 7 characters at offset 18 as the weight. The label has one decimal ("###0.0"). It
    ''' returns "" when there is no Chr(2) or fewer than 16 characters follow it. If no frame
    ''' matches, the result is "N0.0 KG".
    ''' </summary>
    Public Function FindSastekWeight(ByVal strPacket As String) As String
        Dim lblWeight As String
        Try
            Dim strWeight As String
            Dim i As Integer
            Dim fWeight As Single
            Dim t As String

            lblWeight = ""
            fWeight = 0
            i = InStr(strPacket, Chr(2))

            If i = 0 Then
                Return lblWeight
            Else
                ' t always begins with a Chr(2). So inside the loop, InStr(t, Chr(2)) is 1, the
                ' terminator is checked at position 32, and the weight is read from positions 19
                ' to 25.
                t = Mid(strPacket, i)

                If Len(t) < 16 Then
                    Return lblWeight
                End If

                While i > 0
                    i = InStr(t, Chr(2))
                    ' The first frame whose terminator is in place ends the search, even when its
                    ' weight field is not numeric. In that case the weight stays 0.
                    If Mid(t, i + 31, 1) = Chr(3) Then
                        strWeight = Mid(t, i + 18, 7)
                        If IsNumeric(Trim(strWeight)) Then
                            fWeight = CSng(Trim(strWeight))
                        End If
                        Exit While
                    Else
                        ' InStr on Mid(t, 2) returns a position counted from t's second character,
                        ' so i + 1 is the position in t. For example, if the next Chr(2) is t's
                        ' 4th character, InStr returns 3 and Mid(t, 4) starts at it.
                        i = InStr(Mid(t, 2), Chr(2))
                        t = If(i = 0, "", Mid(t, i + 1))
                        i = InStr(t, Chr(2))
                        ' When no later Chr(2) exists, t becomes "" and i becomes 0, which ends
                        ' the loop.
                        If Len(t) = 0 Then
                            Exit While
                        End If
                    End If
                End While

            End If

            If fWeight >= 0 Then
                lblWeight = "N" + Format(fWeight, "###0.0") + " KG"
            Else
                lblWeight = ""

            End If

        Catch ex As Exception
            Logging.LogException(ex, "FindSastekWeight")
        End Try

        Return lblWeight

    End Function

    ''' <summary>
    ''' Finds strConstScaleEndString and takes the 12 characters that start 10 before it. It keeps
    ''' the first character, trims the spaces after it, and drops the last 4 characters. For
    ''' example, "-   12.50 kg" becomes "-12.50 kg" (length 9), then "-12.5", then -12.5.
    ''' </summary>
    Public Function FindAveryBerkelTareWeight(ByVal strPacket As String) As Single
        Try
            Dim strWeight As String
            Dim i As Integer
            Dim fWeight As Single

            fWeight = 0.0

            i = InStr(strPacket, strConstScaleEndString)

            If i > 0 Then
                ' If the marker starts within the first 10 characters, the start position is below
                ' 1 and Mid throws. Any exception here is logged, and the function then falls off
                ' its end and returns 0.
                strWeight = Mid(strPacket, i - 10, 12)

                strWeight = Mid(strWeight, 1, 1) & Trim(Mid(strWeight, 2))

                If IsNumeric(Trim(Mid(strWeight, 1, Len(strWeight) - 4))) Then
                    fWeight = CSng(Mid(strWeight, 1, Len(strWeight) - 4))
                End If
            End If

            Return fWeight


        Catch ex As Exception
            Logging.LogException(ex, "FindAveryBerkelTareWeight")
        End Try

    End Function
    ''' <summary>
    ''' Uses the same Chr(2) frame scan as the Sastek parsers, but the terminator is Chr(13) at
    ''' frame position 17. The weight is 6 characters at positions 11 to 16, read with one implied
    ''' decimal: "001250" becomes 1250 / 10 = 125.0.
    ''' </summary>
    Public Function FindToledoTareWeight(ByVal strPacket As String) As Single
        Try
            Dim strWeight As String
            Dim i As Integer
            Dim fWeight As Single
            Dim t As String

            fWeight = 0.0


            i = InStr(strPacket, Chr(2))


            ' Exit Function returns the default Single, 0, both here and for short packets. It
            ' also returns 0 when no frame matches.
            If i = 0 Then
                Exit Function
            Else
                t = Mid(strPacket, i)

                If Len(t) < 16 Then
                    Exit Function
                End If

                While i > 0
                    i = InStr(t, Chr(2))
                    If Mid(t, i + 16, 1) = Chr(13) Then
                        strWeight = Mid(t, i + 10, 6)
                        If IsNumeric(Trim(strWeight)) Then
                            fWeight = CSng(Trim(strWeight)) / 10
                        End If
                        Exit While
                    Else
                        i = InStr(Mid(t, 2), Chr(2))
                        t = If(i = 0, "", Mid(t, i + 1))
                        i = InStr(t, Chr(2))
                        If Len(t) = 0 Then
                            Exit While
                        End If
                    End If
                End While

            End If

            Return fWeight


        Catch ex As Exception
            Logging.LogException(ex, "FindToledoTareWeight")
        End Try

    End Function
    ''' <summary>
    ''' Uses the same frame rules as FindSastekWeight but returns the raw number. There is no sign
    ''' check, so a negative reading is returned as it is.
    ''' </summary>
    Public Function FindSastekTareWeight(ByVal strPacket As String) As Single
        Try
            Dim strWeight As String
            Dim i As Integer
            Dim fWeight As Single
            Dim t As String

            fWeight = 0.0


            i = InStr(strPacket, Chr(2))


            If i = 0 Then
                Exit Function
            Else
                t = Mid(strPacket, i)

                If Len(t) < 16 Then
                    Exit Function
                End If

                While i > 0
                    i = InStr(t, Chr(2))
                    If Mid(t, i + 31, 1) = Chr(3) Then
                        strWeight = Mid(t, i + 18, 7)
                        If IsNumeric(Trim(strWeight)) Then
                            fWeight = CSng(Trim(strWeight))
                        End If
                        Exit While
                    Else
                        i = InStr(Mid(t, 2), Chr(2))
                        t = If(i = 0, "", Mid(t, i + 1))
                        i = InStr(t, Chr(2))
                        If Len(t) = 0 Then
                            Exit While
                        End If
                    End If
                End While

            End If

            Return fWeight


        Catch ex As Exception
            Logging.LogException(ex, "FindSastekTareWeight")
        End Try

    End Function
    ''' <summary>
    ''' Builds a string from decimal character codes, one code per element. An element that CInt
    ''' cannot convert throws, and the characters decoded before it are returned. For example,
    ''' {"13","x"} gives Chr(13) alone.
    ''' </summary>
    Function ConvertCharArrayDecToString(ByVal strArray() As String) As String
        Dim strString As String
        Try
            Dim intCounter As Integer

            For intCounter = 0 To strArray.Length - 1
                strString = strString & Chr(CInt(strArray(intCounter)))
            Next

        Catch ex As Exception
            Logging.LogException(ex, "ConvertCharArrayDecToString")
        End Try

        Return strString
    End Function
    ''' <summary>
    ''' Opens the fixed log file in append mode on every call and closes it after one line. If the
    ''' folder is missing, the exception is only logged.
    ''' </summary>
    Private Sub WriteLogFile(ByVal strMessage As String)
        Try
            Dim strLogFile As String
            Dim objFileWriter As StreamWriter

            strLogFile = "C:\Web Service Log\PCSWS_Log.txt"

            objFileWriter = New StreamWriter(strLogFile, True)

            objFileWriter.WriteLine(strMessage)

            objFileWriter.Close()

        Catch ex As Exception
            Logging.LogException(ex, "WriteLogFile")
        End Try
    End Sub

#End Region

#Region " Others "
    Private Function ProductType_Insert(ByVal scConnection As SqlConnection, ByVal strProductType As String) As Integer
        Try
            Dim strSQL As String
            Dim intProductTypeID As Integer

            strSQL = "INSERT INTO [ProductType] ([ProductType]) VALUES (@ProductType)"

            ' A Nothing argument is stored as "".
            SqlHelper.ExecuteNonQuery(scConnection, CommandType.Text, strSQL, New SqlParameter("@ProductType", If(strProductType, "")))

            strSQL = "SELECT @@Identity"

            ' ExecuteScalar returns an Object, which is converted to Integer implicitly.
            intProductTypeID = SqlHelper.ExecuteScalar(scConnection, CommandType.Text, strSQL)

            Return intProductTypeID

        Catch ex As Exception
            Logging.LogException(ex, "ProductType_Insert")
        End Try
    End Function

    ''' <summary>
    ''' Matches with LIKE, so any % or _ in the code acts as a wildcard. When several rows match,
    ''' the last one the reader returns wins, and the query sets no order. No match returns -1.
    ''' </summary>
    Private Function GetIDByProductCode( _
        ByVal SQLConnection As SqlConnection, _
        ByVal strProductCode As String _
        ) As Long

        Dim strSQLStr As String
        Dim SQLReader As SqlDataReader
        Dim lngProductID As Long = -1
        Try

            strSQLStr = "SELECT ProductID " _
            & "FROM Product " _
            & "WHERE (ProductPLUCode LIKE @ProductCode)"

            SQLReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQLStr, New SqlParameter("@ProductCode", If(strProductCode, "")))

            While SQLReader.Read()

                lngProductID = CLng(SQLReader.GetValue(0))

            End While

            SQLReader.Close()

        Catch ex As Exception
            Logging.LogException(ex, "GetIDByProductCode")
        End Try

        Return lngProductID
    End Function

    ''' <summary>
    ''' Finds the ID of a product type, or inserts the type when no row matches. If the insert
    ''' fails, the caller gets 0 from ProductType_Insert rather than -1.
    ''' </summary>
    Private Function GetProductTypeID( _
        ByVal SQLConnection As SqlConnection, _
        ByVal strProductType As String _
        ) As Long

        Dim strSQLStr As String
        Dim SQLReader As SqlDataReader
        Dim lngProductType As Long = -1
        Try

            strSQLStr = "SELECT ProductTypeID " _
            & "FROM ProductType " _
            & "WHERE (ProductType LIKE @ProductType)"

            SQLReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQLStr, New SqlParameter("@ProductType", If(strProductType, "")))

            While SQLReader.Read()

                lngProductType = CLng(SQLReader.GetValue(0))

            End While

            ' The reader has to be closed before the insert runs on the same connection, because a
            ' connection allows only one open reader unless MARS is enabled.
            SQLReader.Close()

            If lngProductType = -1 Then
                lngProductType = ProductType_Insert(SQLConnection, strProductType)
            End If
        Catch ex As Exception
            Logging.LogException(ex, "GetProductTypeID")
        End Try

        Return lngProductType
    End Function

    Private Function ProductPackaging_Insert(ByVal scConnection As SqlConnection, ByVal strProductPackaging As String) As Integer
        Try
            Dim strSQL As String
            Dim intProductPackagingID As Integer

            strSQL = "INSERT INTO [ProductPackaging] ([ProductPackaging]) VALUES (@ProductPackaging)"

            SqlHelper.ExecuteNonQuery(scConnection, CommandType.Text, strSQL, New SqlParameter("@ProductPackaging", If(strProductPackaging, "")))

            strSQL = "SELECT @@Identity"

            intProductPackagingID = SqlHelper.ExecuteScalar(scConnection, CommandType.Text, strSQL)

            Return intProductPackagingID

        Catch ex As Exception
            Logging.LogException(ex, "ProductPackaging_Insert")
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates a packaging row with the same rules as GetProductTypeID, including LIKE
    ''' matching, last row wins, -1 before the insert, and 0 if the insert fails.
    ''' </summary>
    Private Function GetProductPackagingID( _
        ByVal SQLConnection As SqlConnection, _
        ByVal strProductPackaging As String _
        ) As Long

        Dim strSQLStr As String
        Dim SQLReader As SqlDataReader
        Dim lngProductPackagingID As Long = -1
        Try

            strSQLStr = "SELECT ProductPackagingID " _
            & "FROM ProductPackaging " _
            & "WHERE (ProductPackaging LIKE @ProductPackaging)"

            SQLReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQLStr, New SqlParameter("@ProductPackaging", If(strProductPackaging, "")))

            While SQLReader.Read()

                lngProductPackagingID = CLng(SQLReader.GetValue(0))

            End While

            SQLReader.Close()

            If lngProductPackagingID = -1 Then
                lngProductPackagingID = ProductPackaging_Insert(SQLConnection, strProductPackaging)
            End If
        Catch ex As Exception
            Logging.LogException(ex, "GetProductPackagingID")
        End Try

        Return lngProductPackagingID
    End Function

    ''' <summary>
    ''' The Boolean is written into the SQL as a literal. CInt(True) is -1 in VB, so Math.Abs turns
    ''' it into 1, and False stays 0. The identity is converted to Short, so a value above 32767
    ''' throws, is logged, and the function returns 0.
    ''' </summary>
    Private Function CompanyType_Insert(ByVal scConnection As SqlConnection, ByVal strCompanyTypeDesc As String, ByVal blnCompanyTypeInactive As Boolean) As Short
        Try
            Dim strSQL As String
            Dim shoProductCompanyTypeID As Short

            strSQL = "INSERT INTO [CompanyType] ([CompanyTypeDesc], [CompanyTypeInactive]) VALUES (@CompanyTypeDesc, " & Math.Abs(CInt(blnCompanyTypeInactive)) & ")"

            SqlHelper.ExecuteNonQuery(scConnection, CommandType.Text, strSQL, New SqlParameter("@CompanyTypeDesc", If(strCompanyTypeDesc, "")))

            strSQL = "SELECT @@Identity"

            shoProductCompanyTypeID = SqlHelper.ExecuteScalar(scConnection, CommandType.Text, strSQL)

            Return shoProductCompanyTypeID

        Catch ex As Exception
            Logging.LogException(ex, "CompanyType_Insert")
        End Try
    End Function

    ''' <summary>
    ''' Creates missing company types with inactive set to False. The Short ID from the insert is
    ''' widened to Long.
    ''' </summary>
    Private Function GetProductCompanyTypeID( _
        ByVal SQLConnection As SqlConnection, _
        ByVal strCompanyTypeDesc As String _
        ) As Long

        Dim strSQLStr As String
        Dim SQLReader As SqlDataReader
        Dim lngProductCompanyTypeID As Long = -1
        Try

            strSQLStr = "SELECT CompanyTypeID " _
            & "FROM CompanyType " _
            & "WHERE (CompanyTypeDesc LIKE @CompanyTypeDesc)"

            SQLReader = SqlHelper.ExecuteReader(SQLConnection, CommandType.Text, strSQLStr, New SqlParameter("@CompanyTypeDesc", If(strCompanyTypeDesc, "")))

            While SQLReader.Read()

                lngProductCompanyTypeID = CLng(SQLReader.GetValue(0))

            End While

            SQLReader.Close()

            If lngProductCompanyTypeID = -1 Then
                lngProductCompanyTypeID = CompanyType_Insert(SQLConnection, strCompanyTypeDesc, False)
            End If

        Catch ex As Exception
            Logging.LogException(ex, "GetProductCompanyTypeID")
        End Try

        Return lngProductCompanyTypeID
    End Function

    ''' <summary>
    ''' Uses the same Math.Abs(CInt(...)) conversion for the active flag. Unlike the other insert
    ''' helpers, it rethrows after logging, so the caller sees the failure instead of getting 0.
    ''' </summary>
    Private Function ProductGroup_Insert(ByVal scConnection As SqlConnection, ByVal strProductGroupDescription As String, ByVal blnProductGroupActive As Boolean) As Integer
        Try
            Dim strSQL As String
            Dim intProductGroupID As Integer

            strSQL = "INSERT INTO [ProductGroup] ([ProductGroupDescription], [ProductGroupActive]) VALUES (@ProductGroupDescription, " & Math.Abs(CInt(blnProductGroupActive)) & ")"

            SqlHelper.ExecuteNonQuery(scConnection, CommandType.Text, strSQL, New SqlParameter("@ProductGroupDescription", If(strProductGroupDescription, "")))

            strSQL = "SELECT @@Identity"

            intProductGroupID = SqlHelper.ExecuteScalar(scConnection, CommandType.Text, strSQL)

            Return intProductGroupID

        Catch ex As Exception
            Logging.LogException(ex, "ProductGroup_Insert")
            Throw
        End Try
    End Function


#End Region

End Class
