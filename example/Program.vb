' The start: does the framework's part. Creates WELNONO.OM_Reports.CLASS, calls METHOD with the
' arguments converted to its parameter types, and prints what comes back, then any ByRef argument
' that changed. file:PATH stands for that file's text; a DataSet parameter reads its file as XML;
' a String() parameter splits its argument on "|"; an empty argument gives a value type its default.
Imports System.IO
Imports System.Reflection

Module Program
    Function Main(ByVal args() As String) As Integer
        Try
            Dim objType As Type = GetType(WELNONO.OM_Reports.Report).Assembly.GetType("WELNONO.OM_Reports." & args(0), True)
            Dim objMethod As MethodInfo = objType.GetMethod(args(1))
            Dim objParams() As ParameterInfo = objMethod.GetParameters()
            Dim objArgs(objParams.Length - 1) As Object
            Dim strBefore(objParams.Length - 1) As String
            For i As Integer = 0 To objParams.Length - 1
                Dim objParamType As Type = objParams(i).ParameterType
                If objParamType.IsByRef Then objParamType = objParamType.GetElementType()
                If i + 2 >= args.Length Then
                    objArgs(i) = If(objParams(i).IsOptional, objParams(i).DefaultValue, Nothing)
                    Continue For
                End If
                Dim strArg As String = args(i + 2)
                If objParamType Is GetType(DataSet) Then
                    Dim Ds As New DataSet
                    Ds.ReadXml(If(strArg.StartsWith("file:"), strArg.Substring(5), strArg))
                    objArgs(i) = Ds
                Else
                    If strArg.StartsWith("file:") Then strArg = File.ReadAllText(strArg.Substring(5))
                    If objParamType Is GetType(String()) Then
                        objArgs(i) = strArg.Split("|"c)
                    Else
                        objArgs(i) = If(strArg = "" AndAlso objParamType.IsValueType, Nothing, Convert.ChangeType(strArg, objParamType))
                    End If
                End If
                strBefore(i) = FnText(objArgs(i))
            Next
            Dim objResult As Object = objMethod.Invoke(Activator.CreateInstance(objType), objArgs)
            If TypeOf objResult Is Array Then
                For Each objItem As Object In CType(objResult, Array)
                    Console.WriteLine(objItem)
                Next
            ElseIf objResult IsNot Nothing Then
                Console.WriteLine(objResult)
            End If
            For i As Integer = 0 To objParams.Length - 1
                If objParams(i).ParameterType.IsByRef AndAlso FnText(objArgs(i)) <> strBefore(i) Then
                    Console.WriteLine(objParams(i).Name & ": " & FnText(objArgs(i)))
                End If
            Next
            Return 0
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException.Message)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
        Return 1
    End Function

    Private Function FnText(ByVal objValue As Object) As String
        If TypeOf objValue Is DataSet Then Return CType(objValue, DataSet).GetXml()
        Return Convert.ToString(objValue)
    End Function
End Module
