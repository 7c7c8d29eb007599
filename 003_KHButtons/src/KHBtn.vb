''' <summary>
''' Events a button raises on disabling or on visibility change.
''' </summary>
Public Interface KHBtn

    Event BtnDisabled(ByVal oBtn As Object)

    Event BtnVisiblityChanged(ByVal oBtn As Object, ByVal oVis As System.Windows.Visibility)

End Interface
