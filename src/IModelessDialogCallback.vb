' Callback contract that receives a DialogResult together with a Form instance.
Option Strict On
Option Explicit On 
Option Infer Off

Public Interface IModelessDialogCallback
    Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form)
End Interface
