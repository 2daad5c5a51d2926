' Declares Boolean-returning callback signatures that take an HTTP result string or response, a
' form control, or a Galdenix button.
Imports System.Net.Http

Public Delegate Function PosGetAsync(ByVal result As String) As Boolean
Public Delegate Function PosPostPut(ByVal result As HttpResponseMessage) As Boolean
Public Delegate Function ValidaControl(ByVal sender As System.Windows.Forms.Control) As Boolean
Public Delegate Function ActiveParent(ByVal sender As Galdenix.Button) As Boolean
