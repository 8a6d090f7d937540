' Test helper: drives the modal dialogs that a library call shows, from a UI timer.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Dialogs

    ''' <summary>Runs run(), handing every open form to act on each tick of a UI timer.</summary>
    Function WhileShown(Of T)(ByVal act As Action(Of Form), ByVal run As Func(Of T)) As T
        Using tmr As New Timer With {.Interval = 200}
            AddHandler tmr.Tick, Sub() Array.ForEach(Application.OpenForms.Cast(Of Form).ToArray, act)
            tmr.Start()
            Return run()
        End Using
    End Function

    Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each d As Control In AllControls(c)
                Yield d
            Next
        Next
    End Function

    Sub Click(ByVal frm As Form, ByVal strText As String)
        AllControls(frm).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = strText).PerformClick()
    End Sub

End Module
