Imports Microsoft.VisualBasic.CompilerServices

''' <summary>Does the scripted page's part: creates WEBMONITOR.WEBMONITOR, gives it its context
''' from the environment, and calls `COMPONENT Method arg…` late-bound, as a page does.</summary>
Module Program
    ''' <summary>
    ''' Names of the context properties set on the page object. Each is read from the environment
    ''' variable WM_ plus its upper-cased name, so DbTO comes from WM_DBTO.
    ''' </summary>
    Private ReadOnly s_arrContext As String() = {"EntityName", "UserName", "FunctionName", "ServiceName", "DbTO", "DbSessionInstructions", "Language",
        "InstallPath", "Dsn", "ComputerName", "DuplicataName", "AdministratingPrivilege", "ValidatingPrivilege", "ReadingPrivilege", "WrittingPrivilege"}

    Function Main(ByVal p_arrArgs As String()) As Integer
        ' Fewer than two arguments prints the usage line and exits with 2. A failure inside the
        ' Try exits with 1, and success exits with 0.
        If p_arrArgs.Length < 2 Then
            Console.Error.WriteLine("usage: COMPONENT Method [arg...]   (COMPONENT: FILTER HST SECURITY REPORT MOBBANK BANKFEES)")
            Return 2
        End If
        Try
            ' Type.GetType returns Nothing when the assembly-qualified name cannot be resolved.
            ' CreateInstance then throws, which ends in the Catch with exit code 1.
            Dim l_oPage As Object = Activator.CreateInstance(Type.GetType("WEBMONITOR.WEBMONITOR, WEBMONITOR"))
            l_oPage.DsnFi = If(Environment.GetEnvironmentVariable("WEBMONITOR_DSN"), "Server=127.0.0.1;Port=3306;Database=WEBMONITOR;User ID=wm;Password=wm")
            l_oPage.DsnFiType = CShort(If(Environment.GetEnvironmentVariable("WM_DSNFITYPE"), "2"))
            ' Default timeout. DbTO is also in s_arrContext, so a set WM_DBTO overwrites this
            ' value in the loop below; this line must stay before the loop.
            l_oPage.DbTO = 30
            For Each l_strName In s_arrContext
                Dim l_strValue = Environment.GetEnvironmentVariable("WM_" & l_strName.ToUpperInvariant())
                ' A missing privilege variable defaults to "True". Other missing names are simply
                ' not set on the page.
                If l_strValue Is Nothing AndAlso l_strName.EndsWith("Privilege") Then l_strValue = "True"
                If l_strValue IsNot Nothing Then CallByName(l_oPage, l_strName, CallType.Let, l_strValue)
            Next

            ' The first argument, upper-cased, names a parameterless member of the page that
            ' returns the component object.
            Dim l_oComponent As Object = CallByName(l_oPage, p_arrArgs(0).ToUpperInvariant(), CallType.Method)
            ' The method name is matched case-insensitively. First throws when nothing matches,
            ' and with overloads the first one GetMethods returns is used.
            Dim l_oMethod = l_oComponent.GetType().GetMethods().First(Function(m) String.Equals(m.Name, p_arrArgs(1), StringComparison.OrdinalIgnoreCase))
            Dim l_arrParams = l_oMethod.GetParameters()
            ' Each extra argument is converted using the parameter type at its position. Passing
            ' more arguments than there are parameters throws an index error.
            Dim l_arrValues As Object() = p_arrArgs.Skip(2).Select(Function(a, i) ToArgument(a, l_arrParams(i).ParameterType)).ToArray()
            ' Flags every ByRef parameter so LateGet writes the callee's output back into
            ' l_arrValues. With no extra arguments the array is empty.
            Dim l_arrCopyBack(l_arrValues.Length - 1) As Boolean
            For l_i = 0 To l_arrValues.Length - 1
                l_arrCopyBack(l_i) = l_arrParams(l_i).ParameterType.IsByRef
            Next

            ' The call is made by name through late binding, so overload resolution runs again
            ' against the supplied values rather than reusing l_oMethod.
            Dim l_objResult = NewLateBinding.LateGet(l_oComponent, Nothing, l_oMethod.Name, l_arrValues, Nothing, Nothing, l_arrCopyBack)
            If l_objResult IsNot Nothing Then Console.WriteLine(l_objResult)
            For l_i = 0 To l_arrValues.Length - 1
                ' After the return value, output strings from ByRef parameters are printed as name
                ' = value.
                If l_arrParams(l_i).ParameterType.IsByRef AndAlso TypeOf l_arrValues(l_i) Is String Then Console.WriteLine(l_arrParams(l_i).Name & " = " & CStr(l_arrValues(l_i)))
            Next
            Return 0
        Catch l_oEx As Exception
            ' Uses the wrapped inner exception's message when there is one, otherwise the
            ' exception's own.
            Console.Error.WriteLine(If(l_oEx.InnerException, l_oEx).Message)
            Return 1
        End Try
    End Function

    ''' <summary>A form posted as key=value&amp;key=value becomes the REQUESTDATA of a method that takes one.</summary>
    Private Function ToArgument(ByVal p_strArg As String, ByVal p_oType As Type) As Object
        ' Only Object or ByRef Object parameters get a REQUESTDATA. GetElementType gives Object
        ' for Object& and Nothing for plain types, so every other parameter receives the raw
        ' string.
        If p_oType.GetElementType() IsNot GetType(Object) AndAlso p_oType IsNot GetType(Object) Then Return p_strArg
        Dim l_oValues As Object = Activator.CreateInstance(Type.GetType("WEBMONITOR.REQUESTDATA, WEBMONITOR"))
        ' Empty pieces from doubled or trailing ampersands are skipped, and "a=1&b=x%20y" adds a →
        ' 1 and b → x y. A piece without "=" makes IndexOf return -1, and Substring then throws.
        For Each l_strPair In p_strArg.Split("&"c).Where(Function(p) p.Length > 0)
            Dim l_iPos = l_strPair.IndexOf("="c)
            l_oValues.Add(Uri.UnescapeDataString(l_strPair.Substring(0, l_iPos)), Uri.UnescapeDataString(l_strPair.Substring(l_iPos + 1)))
        Next
        Return l_oValues
    End Function
End Module
