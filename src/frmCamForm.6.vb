Option Strict On
Option Explicit On 

Imports System.Management
Imports System.Net.Mail
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal


Partial Public Class frmCamForm

    Inherits System.Windows.Forms.Form

End Class
