Imports System.Data.SqlClient
Imports System.Text

Namespace SqlClient
    ''' <summary>
    ''' Parameter names are unique ignoring case, because Add replaces any existing entry. Every
    ''' lookup compares names with the current culture, ignoring case.
    ''' </summary>
    Public Class SqlParameterList
        Inherits List(Of SqlParameter)

        ''' <summary>
        ''' Return True if the collection contains a parameter with given name
        ''' </summary>
        ''' <param name="ParameterName">the parameter's name to check</param>
        ''' <returns>True or False</returns>
        Public Function ContainsParamName(ByVal ParameterName As String) As Boolean
            With Me
                If .Count = 0 Then Return False

                Dim Result As Boolean = False
                For Each item As SqlParameter In Me
                    If String.Equals(item.ParameterName, ParameterName, StringComparison.CurrentCultureIgnoreCase) Then
                        Result = True
                        Exit For
                    End If
                Next
                Return Result
            End With
        End Function

        ''' <summary>
        ''' Create an exact copy of a parameter list
        ''' </summary>
        ''' <returns>a new SqlParameterList Object</returns>
        Public Function Copy() As SqlParameterList
            With Me
                Dim L As SqlParameterList = New SqlParameterList
                For Each item As SqlParameter In Me
                    ' Clones are new SqlParameter objects not attached to any command. The copy
                    ' can therefore be added to a command while the originals are still attached
                    ' elsewhere.
                    L.Add(CType(CType(item, ICloneable).Clone, SqlParameter))
                Next
                Return L
            End With
        End Function

        ''' <summary>
        ''' Find the SqlParameter object with given ParameterName (not case-sensitive)
        ''' </summary>
        ''' <param name="ParameterName">the parameter name you want to find</param>
        ''' <returns>a SqlParameter or Nothing</returns>
        Public Function Find(ByVal ParameterName As String) As SqlParameter
            With Me
                If .Count = 0 Then Return Nothing

                Dim Result As SqlParameter = Nothing
                Dim CurrentItem As SqlParameter
                For Each CurrentItem In Me
                    If String.Equals(CurrentItem.ParameterName, ParameterName, StringComparison.CurrentCultureIgnoreCase) Then
                        Result = CurrentItem
                        Exit For
                    End If
                Next
                Return Result
            End With
        End Function

        ''' <summary>
        ''' Find the SqlParameter object with given Name (not case-sensitive)
        ''' </summary>
        ''' <param name="ParameterName">the parameter name you want to find</param>
        ''' <returns>a SqlParameter or Throw an ArgumentException if not found</returns>
        Public Overloads Default Property Item(ByVal ParameterName As String) As SqlParameter
            Get
                ' Find has confirmed a match exists, so the loop below always stops on it.
                ' String.Compare with True also compares with the current culture ignoring case,
                ' so both searches agree.
                If Me.Find(ParameterName) Is Nothing Then
                    Throw New ArgumentException(String.Format("Collection does not contain an element '{0}'.", ParameterName))
                Else
                    Dim Index As Integer = 0
                    For Index = 0 To Me.Count - 1
                        If String.Compare(Item(Index).ParameterName, ParameterName, True) = 0 Then
                            Exit For
                        End If
                    Next
                    Return Item(Index)
                End If
            End Get
            Set(ByVal Value As SqlParameter)
                ' Always throws. To replace a parameter, call Add with the same name.
                Throw New InvalidOperationException("List items cannot be set using this property overload.")
            End Set
        End Property

        ''' <summary>
        ''' Add a parameter to the list
        ''' </summary>
        ''' <param name="Parameter">the parameter to add</param>
        ''' <returns>the parameter added</returns>
        ''' <remarks>If a parameter with same parameter name already exists, it will be replaced.</remarks>
        Public Overloads Function Add(ByVal Parameter As SqlParameter) As SqlParameter
            ' Removes any parameter with the same name ignoring case first. A replaced parameter
            ' therefore moves to the end of the list.
            Remove(Parameter.ParameterName)
            MyBase.Add(Parameter)
            Return Parameter
        End Function

        ''' <summary>
        ''' Add a parameter to the list
        ''' </summary>
        ''' <param name="ParameterName">a String containing the parameter name</param>
        ''' <param name="ParameterType">a <see cref="SqlDbType">SqlDbType</see> enumeration value</param>
        ''' <param name="Value">an Object representing the parameter's value</param>
        ''' <returns>the parameter added</returns>
        Public Overloads Function Add(ByVal ParameterName As String, ByVal ParameterType As SqlDbType, ByVal Value As Object) As SqlParameter
            Dim p As New SqlParameter(ParameterName, ParameterType)
            ' Nothing is turned into DBNull.Value so SQL NULL is sent. A parameter whose Value is
            ' Nothing would be treated as not supplied.
            If Value Is Nothing Then
                p.Value = DBNull.Value
            Else
                p.Value = Value
            End If
            Return Add(p)
        End Function

        ''' <summary>
        ''' Remove the Parameter with same Name as the given string
        ''' </summary>
        ''' <param name="ParameterName">the parameter's name</param>
        Public Shadows Sub Remove(ByVal ParameterName As String)
            With Me
                If .Count = 0 Then Exit Sub

                Dim prm As SqlParameter = Nothing
                For Each CurrentItem As SqlParameter In Me
                    If String.Equals(CurrentItem.ParameterName, ParameterName, StringComparison.CurrentCultureIgnoreCase) Then
                        prm = CurrentItem
                        Exit For
                    End If
                Next

                If Not (prm Is Nothing) Then
                    MyBase.Remove(prm)
                End If
            End With
        End Sub

        ''' <summary>
        ''' One line per parameter: name, value, SqlDbType and Size, or a fixed message when the
        ''' list is empty.
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Dim Result As New StringBuilder
                If .Count = 0 Then
                    Result.Append("[Parameter list is empty]")
                Else
                    For Each p As SqlParameter In Me
                        Result.AppendFormat("Parameter {0}: {1} ({2}, {3})" & vbCrLf, p.ParameterName, p.Value, p.SqlDbType.ToString, p.Size)
                    Next
                End If
                Return Result.ToString
            End With
        End Function

        Public Function ToStringHtml() As String
            With Me
                Dim Result As New StringBuilder
                If .Count = 0 Then
                    Result.Append("<p>[Parameter list is empty]</p>")
                Else
                    If .Count > 0 Then
                        Result.Append("<ul>")
                        For Each p As SqlParameter In Me
                            Result.AppendFormat("<li>Parameter {0}: {1} ({2}, {3})</li>" & vbCrLf, p.ParameterName, Net.WebUtility.HtmlEncode(Convert.ToString(p.Value)), p.SqlDbType.ToString, p.Size)
                        Next
                        Result.AppendLine("</ul>")
                    End If
                End If
                Return Result.ToString
            End With
        End Function

    End Class
End Namespace
