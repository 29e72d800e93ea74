''' <summary>
''' Starts RequestFlow as its callers do, through Statics.IxletecRoot and then Statics.RF. Statics
''' keeps the first engine it built; Fresh drops it so that a test can watch a start of its own.
''' </summary>
Module Engine
    Public ReadOnly Root As String = IO.Path.GetDirectoryName(GetType(Engine).Assembly.Location)

    Function Fresh(Optional ByVal folder As String = Nothing) As RequestFlow
        GetType(Statics).GetField("cRF", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Statics.IxletecRoot = If(folder, Root)
        Return Statics.RF
    End Function

    ''' <summary>The items a collection's own IEnumerator members give after a Reset, 100 at the most.</summary>
    Function Walked(ByVal items As IEnumerator) As List(Of Object)
        Dim seen As New List(Of Object)
        items.Reset()
        While seen.Count < 100 AndAlso items.MoveNext()
            seen.Add(items.Current)
        End While
        Return seen
    End Function

    ''' <summary>The error number less vbObjectError, and the message, of what a start raised.</summary>
    Function StartError(Optional ByVal folder As String = Nothing) As Tuple(Of Integer, String)
        Try
            Fresh(folder)
        Catch ex As Exception
            Return Tuple.Create(Err.Number - vbObjectError, ex.Message)
        End Try
        Return Tuple.Create(0, "")
    End Function
End Module

''' <summary>The running engine, started on the shipped Ixletec.INI when no test has started it yet.</summary>
Module Running
    ReadOnly Property RF As RequestFlow
        Get
            Statics.IxletecRoot = Engine.Root
            Return Statics.RF
        End Get
    End Property

    ReadOnly Property IniPath As String
        Get
            Return IO.Path.Combine(Engine.Root, "Ixletec.INI")
        End Get
    End Property

    ''' <summary>The lines of Logs\&lt;file&gt;.log under IxletecRoot ("" when there is none yet).</summary>
    Function LogText(ByVal file As String) As String
        Dim path = IO.Path.Combine(Engine.Root, "Logs", file & ".log")
        Return If(IO.File.Exists(path), IO.File.ReadAllText(path), "")
    End Function
End Module

Module Settings
    ''' <summary>The running engine with an application's settings loaded afresh (the user from the INI).</summary>
    Function Loaded(Optional ByVal application As String = "ILL Borrowing", Optional ByVal identifier As String = "") As RequestFlow
        Dim flow = Running.RF
        flow.AppLoginUserID = ""
        flow.ID_LoadAppSettings(application, identifier)
        Return flow
    End Function

    ''' <summary>Runs action with Ixletec.INI changed by edit, and puts the file back afterwards.</summary>
    Sub WithIni(ByVal edit As Func(Of String, String), ByVal action As Action)
        Dim original = IO.File.ReadAllText(IniPath)
        IO.File.WriteAllText(IniPath, edit(original))
        Try
            action()
        Finally
            IO.File.WriteAllText(IniPath, original)
        End Try
    End Sub

    Sub Sql(ByVal text As String) ' DB has its settings once the engine has started
        Dim started = Running.RF
        Call New DB().ExecuteNonQuery(CommandType.Text, text)
    End Sub

    Function Scalar(ByVal text As String) As Object
        Dim started = Running.RF
        Return New DB().ExecuteScalar(CommandType.Text, text)
    End Function
End Module
