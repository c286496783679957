'stand-in for SQL Server, the host that loads this assembly: it finds a routine by name as EXTERNAL NAME does,
'passes it the arguments as T-SQL would, and prints what SQL Server would return; it does no more than that
'usage: SqlServerHost ROUTINE [ARG ...]
Module SqlServerHost

    Function Main(ByVal Args() As String) As Integer
        Dim Routine As MethodInfo = GetType(StoredProcedures).GetMethod(Args(0), BindingFlags.Public Or BindingFlags.Static)
        If Routine Is Nothing Then
            Routine = GetType(UserDefinedFunctions).GetMethod(Args(0), BindingFlags.Public Or BindingFlags.Static)
        End If
        Dim Params() As ParameterInfo = Routine.GetParameters()
        Dim Values(Params.Length - 1) As Object
        Dim NextArg As Integer = 1
        For i As Integer = 0 To Params.Length - 1
            'an OUTPUT (ByRef) parameter takes no argument
            If Not Params(i).ParameterType.IsByRef Then
                Values(i) = FromText(Params(i).ParameterType, Args(NextArg))
                NextArg += 1
            End If
        Next
        Try
            Dim Result As Object = Routine.Invoke(Nothing, Values)
            Dim FunctionAttribute As SqlFunctionAttribute = Routine.GetCustomAttribute(Of SqlFunctionAttribute)()
            If FunctionAttribute IsNot Nothing AndAlso FunctionAttribute.FillRowMethodName IsNot Nothing Then
                'table-valued function: one row from the fill-row method for each element
                Dim FillRow As MethodInfo = Routine.DeclaringType.GetMethod(FunctionAttribute.FillRowMethodName)
                Dim Row(FillRow.GetParameters().Length - 1) As Object
                Console.WriteLine(String.Join(vbTab, FillRow.GetParameters().Skip(1).Select(Function(p) p.Name)))
                For Each obj As Object In CType(Result, IEnumerable)
                    Row(0) = obj
                    FillRow.Invoke(Nothing, Row)
                    Console.WriteLine(String.Join(vbTab, Row.Skip(1).Select(AddressOf ToText)))
                Next
            Else
                Console.WriteLine(ToText(Result))
                For i As Integer = 0 To Params.Length - 1
                    If Params(i).ParameterType.IsByRef Then
                        Console.WriteLine("@" & Params(i).Name & " = " & ToText(Values(i)))
                    End If
                Next
            End If
            Return 0
        Catch e As TargetInvocationException
            'SQL Server reports a .NET error with its inner exceptions
            Console.Error.WriteLine(e.InnerException.ToString())
            Return 1
        End Try
    End Function

    Private Function FromText(ByVal ParamType As Type, ByVal Text As String) As Object
        If ParamType Is GetType(SqlString) Then
            Return New SqlString(Text)
        ElseIf ParamType Is GetType(SqlByte) Then
            Return New SqlByte(Byte.Parse(Text))
        ElseIf ParamType Is GetType(SqlBytes) Then
            Return New SqlBytes(SoapHexBinary.Parse(Text.Substring(2)).Value)
        End If
        Return Text
    End Function

    Private Function ToText(ByVal Value As Object) As String
        If TypeOf Value Is SqlBytes Then
            Return "0x" & New SoapHexBinary(CType(Value, SqlBytes).Value).ToString()
        End If
        Return Value.ToString()
    End Function

End Module
