Imports System.Drawing.Imaging
Imports System.Management
Imports System.Resources
Imports System.Runtime.Serialization.Formatters.Binary
Imports VIDEOCAPXLib
Imports System.ServiceProcess
Imports System.Web
Imports System.Threading.Thread
Imports System.Net.Mime
Imports System.Net.Sockets
Imports System.Net.Mail


Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

End Class
