Namespace SolveTra
''' <summary>
''' The result of every DocManager call. Success is signalled by DocManagerException being Nothing.
''' </summary>
Public Class DocManagerResult

    ''' <summary>
    ''' The kinds of failure a DocManager call reports in DocManagerExceptionCode.
    ''' </summary>
    Public Enum ExceptionCode
        NoConverterForThisType
        FileNameError
        PathDoesNotExist
        FileAccessError
        MicrosoftApplicationError
        ArchiveHandlerError
        ParseError
    End Enum

    ''' <summary>
    ''' What DocManagerAdditionalOutput holds.
    ''' </summary>
    Public Enum AdditionalOutputCode
        AdditionalErrorInfo
        FileAlreadyConvertedSuccessfully
        SuccessfullyConvertedOriginalCopiedToNewLocation
        Info
    End Enum

    Private _CurrentAction As String
    Private _Output As String
    Private _DocManagerException As Exception
    Private _DocManagerExceptionCode As ExceptionCode
    Private _DocManagerAdditionalOutput As String
    Private _DocManagerAdditionalOutputCode As AdditionalOutputCode

    ''' <summary>
    ''' Gets or sets the step the call was at, so a failure names the step that failed.
    ''' </summary>
    Public Property CurrentAction() As String
        Get
            Return _CurrentAction
        End Get
        Set(ByVal value As String)
            _CurrentAction = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the path the call produced: the converted document, or the temporary folder.
    ''' </summary>
    Public Property Output() As String
        Get
            Return _Output
        End Get
        Set(ByVal value As String)
            _Output = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the exception met, or Nothing when the call succeeded.
    ''' </summary>
    Public Property DocManagerException() As Exception
        Get
            Return _DocManagerException
        End Get
        Set(ByVal value As Exception)
            _DocManagerException = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the kind of failure held in DocManagerException.
    ''' </summary>
    Public Property DocManagerExceptionCode() As ExceptionCode
        Get
            Return _DocManagerExceptionCode
        End Get
        Set(ByVal value As ExceptionCode)
            _DocManagerExceptionCode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets text that tells more of the result, such as where the file was saved.
    ''' </summary>
    Public Property DocManagerAdditionalOutput() As String
        Get
            Return _DocManagerAdditionalOutput
        End Get
        Set(ByVal value As String)
            _DocManagerAdditionalOutput = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets what DocManagerAdditionalOutput holds.
    ''' </summary>
    Public Property DocManagerAdditionalOutputCode() As AdditionalOutputCode
        Get
            Return _DocManagerAdditionalOutputCode
        End Get
        Set(ByVal value As AdditionalOutputCode)
            _DocManagerAdditionalOutputCode = value
        End Set
    End Property

End Class
End Namespace
