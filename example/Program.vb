Imports SolveTra

''' <summary>
''' Example program on DocManager:
''' convert &lt;file&gt; [&lt;target folder&gt; [&lt;start token&gt; &lt;end token&gt;]]
''' props &lt;file&gt; &lt;track&gt; &lt;matter&gt; &lt;version&gt;
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 0 when DocManager reports no exception and 1 when it does, after printing the error
    ''' code and message. It returns 2 after printing the usage when the arguments fit neither
    ''' command.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim oRet As DocManagerResult
        ' convert takes two, three or five arguments. Four is refused because the start and end
        ' tokens come only as a pair. For example, convert a.rtf out has three arguments and
        ' passes out as the target folder.
        If args.Length >= 2 AndAlso args.Length <= 5 AndAlso args.Length <> 4 AndAlso args(0) = "convert" Then
            If args.Length = 5 Then
                DocManager.BespokeStartToken = args(3)
                DocManager.BespokeEndToken = args(4)
            End If
            ' With no target folder an empty string is passed, and the tests show the result then
            ' lands beside the original.
            oRet = DocManager.ConvertDocument(args(1), If(args.Length > 2, args(2), String.Empty))
        ElseIf args.Length = 5 AndAlso args(0) = "props" Then
            oRet = DocManager.SetEvlavelDocumentProperties(args(1), args(2), args(3), args(4))
        Else
            Console.WriteLine("usage: convert <file> [<target folder> [<start token> <end token>]]")
            Console.WriteLine("       props <file> <track> <matter> <version>")
            Return 2
        End If
        Console.WriteLine("CurrentAction: " & oRet.CurrentAction)
        Console.WriteLine("Output: " & oRet.Output)
        Console.WriteLine("DocManagerAdditionalOutputCode: " & oRet.DocManagerAdditionalOutputCode.ToString)
        Console.WriteLine("DocManagerAdditionalOutput: " & oRet.DocManagerAdditionalOutput)
        If oRet.DocManagerException Is Nothing Then
            Console.WriteLine("Succeeded")
            Return 0
        End If
        Console.WriteLine("DocManagerExceptionCode: " & oRet.DocManagerExceptionCode.ToString)
        Console.WriteLine("DocManagerException: " & oRet.DocManagerException.Message)
        Return 1
    End Function

End Module
