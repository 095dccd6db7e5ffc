''' <summary>
''' What the controller tests share: finding controls, answering dialogs, reading the shipped schemas.
''' </summary>
Module TestSupport

    Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Runs answer on the first form of type T once it shows as a dialog.</summary>
    Sub WhenShown(Of T As Form)(ByVal answer As Action(Of T))
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    If TypeOf f Is T AndAlso f.Visible AndAlso f.Modal Then
                                        tm.Stop()
                                        answer(DirectCast(f, T))
                                        Exit For
                                    End If
                                Next
                            End Sub
        tm.Start()
    End Sub

    ''' <summary>The text of a schema file shipped in 005's src/Schema.</summary>
    Function Schema(ByVal name As String) As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(folder & "/005_TELLARAALVEROWalkerModeling/src/Schema/" & name & ".sql")
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return File.ReadAllText(folder & "/005_TELLARAALVEROWalkerModeling/src/Schema/" & name & ".sql")
    End Function

End Module
