' Stand-in for the maker's helper library (TPCommon.Log), which is not to be had.
' Writes each line through System.Diagnostics.Trace and never throws.
Namespace TPCommon

    Public Class Log

        Public Enum LevelType
            [Error]
            Debug
            VerboseDebug
            Trace
            Info
            Information
            LogInfo
            Normal
        End Enum

        Public Enum LoggerType
            None
            DB
            LogToDB
            File
            LogFile
            Logger
            Everything
            ZenraVia
            AnagT
        End Enum

        Public Shared Sub WriteLog(ByVal Level As LevelType, ByVal Logger As LoggerType, ByVal Message As String,
                                   Optional ByVal Ex As Exception = Nothing,
                                   Optional ByVal Data As Object = Nothing)
            Try
                Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", Date.Now, Level, Message)
                If Ex IsNot Nothing Then line &= " " & Ex.ToString()
                If Data IsNot Nothing Then line &= " " & Data.ToString()
                System.Diagnostics.Trace.WriteLine(line, Logger.ToString())
            Catch
            End Try
        End Sub

    End Class

    Public Class BarCode

        ' GS1 mod 10 check digit of a code given without its check digit.
        Public Shared Function ComputeEANCheckDigit(ByVal Code As String) As String
            If String.IsNullOrEmpty(Code) Then Throw New ArgumentException("Empty code")
            Dim sum As Integer = 0
            Dim weight As Integer = 3
            For i As Integer = Code.Length - 1 To 0 Step -1
                If Code(i) < "0"c OrElse Code(i) > "9"c Then Throw New ArgumentException("Not a numeric code: " & Code)
                sum += (AscW(Code(i)) - AscW("0"c)) * weight
                weight = 4 - weight
            Next
            Return ((10 - sum Mod 10) Mod 10).ToString()
        End Function

        Public Shared Function ComputeEANCartoneCheckDigit(ByVal Code As String) As String
            Return ComputeEANCheckDigit(Code)
        End Function

    End Class

End Namespace
