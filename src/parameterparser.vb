''' <summary>
''' Groups a command's argument list into named parameters and answers lookups by name.
''' parseParameters fills one dictionary from lists like -p name value value. The getters read that
''' dictionary, falling back to an empty list or a default string when a name is absent.
''' </summary>
Public Class ParameterParser
    Private parameterDictionary As Dictionary(Of String, List(Of String))

    Public Sub New()
        parameterDictionary = New Dictionary(Of String, List(Of String))()
    End Sub

    Public Sub parseParameters(paramValues As List(Of String))
        Dim CollectingArgument = False
        Dim CurrentArgumentName = ""
        Dim CurrentArguments = New List(Of String)()

        For Each arg In paramValues
            If CollectingArgument Then
                CollectingArgument = False
                ' Names are stored lowercased, but lookups compare argName exactly, so callers
                ' must ask with lowercase names.
                CurrentArgumentName = arg.ToLower()
            ElseIf arg = "-p" Then
                CollectingArgument = True
            Else
                ' Values before the first -p are dropped, and a name with no values never gets an
                ' entry. ["-p","FileName","a","b","-p","dpi","300"] gives filename=[a,b] and
                ' dpi=[300].
                If Not CurrentArgumentName = "" Then
                    If parameterDictionary.ContainsKey(CurrentArgumentName) Then
                        ' A repeated name, or a second parseParameters call, appends to the
                        ' existing list instead of replacing it.
                        parameterDictionary(CurrentArgumentName).Add(arg)
                    Else
                        CurrentArguments = New List(Of String)()
                        CurrentArguments.Add(arg)
                        parameterDictionary.Add(CurrentArgumentName, CurrentArguments)
                    End If
                End If
            End If
        Next

    End Sub

    Public Function getParameterValues(argName As String) As List(Of String)
        Return getParameterValues(argName, New List(Of String)())
    End Function
    Public Function getParameterValuesLowercase(argName As String) As List(Of String)
        Return getParameterValuesLowercase(argName, New List(Of String)())
    End Function

    Public Function getParameterValues(argName As String, defaultval As List(Of String)) As List(Of String)
        If parameterDictionary.ContainsKey(argName) Then
            ' Returns the stored list itself, so changes made by the caller show up in later
            ' lookups.
            Return parameterDictionary.Item(argName)
        Else
            Return defaultval
        End If
    End Function
    Public Function getParameterValuesLowercase(argName As String, defaultval As List(Of String)) As List(Of String)
        If parameterDictionary.ContainsKey(argName) Then
            ' Builds a new lowercased copy, leaving the stored values untouched.
            Dim valueLowercase = New List(Of String)()
            For Each item In parameterDictionary.Item(argName)
                valueLowercase.Add(item.ToLower())
            Next
            Return valueLowercase
        Else
            Return defaultval
        End If
    End Function

    Public Function isSingleParameterValue(value As List(Of String)) As Boolean
        If (value.Count() = 1) Then Return True
        Return False
    End Function

    Public Function getAsSingleParameterValue(value As List(Of String)) As String
        Return getAsSingleParameterValue(value, "")
    End Function

    Public Function getAsSingleParameterValue(value As List(Of String), defaultval As String) As String
        Dim singlevalue As String = ""
        ' Joins the values with single spaces, so ["my","file.png"] becomes "my file.png". An
        ' empty list yields defaultval.
        If (value.Count > 0) Then
            For Each item In value
                If Not singlevalue = "" Then singlevalue += " "
                singlevalue += item
            Next
        Else
            singlevalue = defaultval
        End If
        Return singlevalue
    End Function

End Class
