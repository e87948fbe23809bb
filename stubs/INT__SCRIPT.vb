' STAND-IN: the host program's script engine. It is outside code that is not rebuilt here; the
' entity only receives it in Init and keeps it, so this plain type lets the library compile and run.
''' <summary>Stand-in for the host's script engine (no scripts are run).</summary>
Public Class INT__SCRIPT
End Class
