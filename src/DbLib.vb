Option Explicit On
Option Strict On

Imports System
Imports System.Xml

Public NotInheritable Class DbLib

    ' this module contains common functions used in the other modules

    Public Shared Function BoolToChar(ByVal Bool As Boolean) As String
        ' converts a Boolean value to a Y/N value per the database eye
        If Bool Then
            BoolToChar = "Y"
        Else
            BoolToChar = "N"
        End If
    End Function

    ''' <summary>
    ''' Only a single character is accepted. "Y", "y", "T", "t" and "1" give True, any other
    ''' character gives False, and empty or Nothing throws.
    ''' </summary>
    Public Shared Function CharToBool(ByVal Chr As String) As Boolean
        ' converts a Y/T/1 value to True and any other single character to False
        If String.IsNullOrEmpty(Chr) OrElse Chr.Length <> 1 Then
            Throw New ArgumentException("Parameter must be a single character.", "Chr")
        End If
        If Chr.ToUpper = "Y" OrElse Chr.ToUpper = "T" OrElse Chr = "1" Then
            CharToBool = True
        Else
            CharToBool = False
        End If
    End Function

    ''' <summary>
    ''' ToStr trims the value and turns Nothing or DBNull into "", so " y " gives True and DBNull
    ''' throws ArgumentException from the string overload.
    ''' </summary>
    Public Shared Function CharToBool(ByVal Obj As Object) As Boolean

        ' converts an object to its string form, then to a boolean value
        CharToBool = DbLib.CharToBool(DbLib.ToStr(Obj))

    End Function

    Public Shared Function GetXMLValue(ByVal Field As Object) As XmlDocument
        ' trap any errors that may occur
        Dim Doc As New XmlDocument
        ' With no resolver, external DTDs and entities are not fetched while loading.
        Doc.XmlResolver = Nothing
        ' A null Field fails on ToString inside the Try, so both null and malformed input return
        ' Nothing instead of throwing.
        Try
            Doc.LoadXml(Field.ToString)
        Catch ex As Exception
            Doc = Nothing
        End Try
        GetXMLValue = Doc
    End Function

    Public Shared Function ToBoolean(ByVal Value As Object) As Boolean

        ' returns a true boolean depending on the value passed
        ' if the value meets the criteria below then return a true boolean
        Dim Ret As Boolean = False

        If Value Is Nothing OrElse Value Is DBNull.Value Then
            Ret = False
        Else
            ' A numeric value is True only if CInt gives a non-zero result, so "2" is True and
            ' "0.4" is False. Values outside the Integer range throw OverflowException. Apart from
            ' numbers, only "Y" or "y" gives True; unlike CharToBool, "T" does not.
            If IsNumeric(Value) AndAlso CInt(Value) <> 0 Then
                Ret = True
            ElseIf Value.ToString.ToUpper = "Y" Then
                Ret = True
            End If
        End If

        Return Ret

    End Function

    Public Shared Function ToBooleanNull(ByVal Value As Object) As Boolean?

        If Value Is Nothing OrElse Value Is DBNull.Value Then
            ToBooleanNull = Nothing
        Else
            ToBooleanNull = ToBoolean(Value)
        End If

    End Function

    Public Shared Function ToDecimal(ByVal Value As Object) As Decimal

        ' Anything non-numeric, including DBNull, gives the sentinel Decimal.MinValue, not zero,
        ' so callers must test for it.
        If IsNumeric(Value) Then
            ToDecimal = CDec(Value)
        Else
            ToDecimal = Decimal.MinValue
        End If

    End Function

    ''' <summary>
    ''' Unlike ToDecimal, non-numeric text throws here, and only Nothing or DBNull map to a null
    ''' result.
    ''' </summary>
    Public Shared Function ToDecimalNull(ByVal Value As Object) As Decimal?

        ' returns a Nullable(Of Decimal)
        If IsNumeric(Value) Then
            Return New Decimal?(CDec(Value))
        ElseIf Value Is DBNull.Value OrElse Value Is Nothing Then
            Return Nothing
        Else
            Throw New ArgumentException("Value is neither a number nor DBNull.")
        End If

    End Function

    Public Shared Function ToInteger(ByVal Value As Object) As Integer

        If IsNumeric(Value) Then
            ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. Out-of-range values
            ' throw OverflowException.
            ToInteger = CInt(Value)
        Else
            ToInteger = Integer.MinValue
        End If

    End Function

    Public Shared Function ToIntegerNull(ByVal Value As Object) As Integer?

        ' returns a Nullable(Of Integer)
        If IsNumeric(Value) Then
            Return New Integer?(CInt(Value))
        ElseIf Value Is DBNull.Value OrElse Value Is Nothing Then
            Return Nothing
        Else
            Throw New ArgumentException("Value is neither a number nor DBNull.")
        End If

    End Function

    Public Shared Function ToDateTime(ByVal Value As Object) As DateTime

        ' IsDate parses strings by the current culture. Anything it rejects gives Date.MinValue.
        If IsDate(Value) Then
            ToDateTime = Convert.ToDateTime(Value)
        Else
            ToDateTime = Date.MinValue
        End If

    End Function

    Public Shared Function ToDateTimeNull(ByVal Value As Object) As DateTime?

        ' returns a Nullable(Of DateTime)
        If IsDate(Value) Then
            Return New DateTime?(Convert.ToDateTime(Value))
        ElseIf Value Is DBNull.Value OrElse Value Is Nothing Then
            Return Nothing
        Else
            Throw New ArgumentException("Value is not a valid DateTime.", "Value")
        End If

    End Function

    Public Shared Function ToLong(ByVal Value As Object) As Long

        If IsNumeric(Value) Then
            ToLong = CLng(Value)
        Else
            ToLong = Long.MinValue
        End If

    End Function

    Public Shared Function ToLongNull(ByVal Value As Object) As Long?

        ' returns a Nullable(Of Long)
        If IsNumeric(Value) Then
            Return New Long?(CLng(Value))
        ElseIf Value Is DBNull.Value OrElse Value Is Nothing Then
            Return Nothing
        Else
            Throw New ArgumentException("Value is neither a number nor DBNull.")
        End If

    End Function

    Public Shared Function ToStr(ByVal Value As Object) As String

        If Value Is Nothing OrElse Value Is DBNull.Value Then
            ToStr = ""
        Else
            ' evaluates to a string with no leading or trailing spaces
            ToStr = Value.ToString.Trim
        End If

    End Function

    ''' <summary>
    ''' This is the same as ToStr except that Nothing or DBNull give Nothing instead of "".
    ''' </summary>
    Public Shared Function ToStrNull(ByVal Value As Object) As String
        If Value Is Nothing OrElse Value Is DBNull.Value Then
            ' Value can only evaluate to nothing
            ToStrNull = Nothing
        Else
            ' evaluates to a string with no leading or trailing spaces
            ToStrNull = Value.ToString.Trim
        End If

    End Function

End Class
