Namespace SqlClient
' Custom exceptions have to inherit from System.Exception
Public Class SqlDbException
    Inherits Exception
    Private pCmdString As String
    Private pParams As SqlParameterList

    Public Property CommandString() As String
        Get
            Return Me.pCmdString
        End Get
        Set(ByVal value As String)
            Me.pCmdString = value
        End Set
    End Property

    ''' <summary>
    ''' This property never returns Nothing. A missing list is created once and kept for later
    ''' calls.
    ''' </summary>
    Public ReadOnly Property Parameters() As SqlParameterList
        Get
            ' in case the pParams object is null, return a new SqlParameterList object
            If Me.pParams Is Nothing Then Me.pParams = New SqlParameterList
            Return Me.pParams
        End Get
    End Property

    '' Constructors that support exceptions.
    Public Sub New()

        ' initialize the pCmdString property to an empty string
        ' and the pParams object to an empty SqlParameterList
        Me.pCmdString = ""
        Me.pParams = New SqlParameterList

    End Sub

    Public Sub New(ByVal Message As String)

        ' passes a string from the calling procedure to
        ' the initial System.Exception constructor to display a custom error message
        MyBase.New(Message)
        ' initialize the pCmdString property to an empty string
        ' and the pParams object to an empty SqlParameterList
        Me.pCmdString = ""
        Me.pParams = New SqlParameterList

    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)

        ' passes an Exception object from the calling procedure to
        ' the initial System.Exception constructor to display a custom error message
        MyBase.New(Message, InnerException)
        ' initialize the pCmdString property to an empty string
        ' and the pParams object to an empty SqlParameterList
        Me.pCmdString = ""
        Me.pParams = New SqlParameterList

    End Sub

    ''' <summary>
    ''' Only the command is recorded here, and Parameters starts empty.
    ''' </summary>
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception, ByVal Command As String)

        ' passes an Exception object from the calling procedure to
        ' the initial System.Exception constructor to display a custom error message
        MyBase.New(Message, InnerException)
        ' populate the property with the SQL command
        Me.pCmdString = Command
        ' initialize the pParams object to an empty SqlParameterList
        Me.pParams = New SqlParameterList

    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception, ByVal Command As String, ByVal Params As SqlParameterList)

        ' passes an Exception object from the calling procedure to
        ' the initial System.Exception constructor to display a custom error message
        MyBase.New(Message, InnerException)
        ' populate the properties with the SQL command and a copy of the SqlParameterList object
        Me.pCmdString = Command
        ' Params can be Nothing, and then Parameters gives an empty list.
        If Not (Params Is Nothing) Then Me.pParams = Params.Copy

    End Sub

    ''' <summary>
    ''' The base text holds the type, message, inner exception and stack trace, but not
    ''' CommandString or Parameters.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return MyBase.ToString
    End Function

    ''' <summary>
    ''' The text of ToString, HTML-encoded, since the message can hold parameter values.
    ''' </summary>
    Public Function ToHtmlString() As String
        Return Net.WebUtility.HtmlEncode(Me.ToString)
    End Function

End Class

End Namespace
