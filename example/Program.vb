' Checks a date and an amount as a form of the CRM does, then shows the date and its consumption tax.
' Usage: mono PELNOTRACRM.Example.exe CONNECTION_STRING yyyymmdd AMOUNT
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim cf As New cls_PelnotraCommonFunction
        Dim amount As Double
        Dim day As Date
        Dim slashed As String

        Console.OutputEncoding = New Text.UTF8Encoding(False)
        cf.ConectionString = args(0)
        If Not cf.IsNumericEx(args(2), amount) Then
            Console.WriteLine("金額が正しくありません: " & args(2))
            Return 1
        End If
        slashed = cf.LongToDate(args(1))
        If Not cf.IsDateEx(slashed, day) Then
            Console.WriteLine("日付が正しくありません: " & args(1))
            Return 1
        End If

        Console.WriteLine("日付     : " & slashed & " (" & cf.WarekiFormat(day, "ggy年M月d日") & ")")
        Console.WriteLine("外消費税 : " & cf.Calc_消費税(CInt(args(1)), amount, cls_PelnotraCommonFunction.税込区分.外消費税))
        Console.WriteLine("内消費税 : " & cf.Calc_消費税(CInt(args(1)), amount, cls_PelnotraCommonFunction.税込区分.内消費税))
        Return 0
    End Function

End Module
