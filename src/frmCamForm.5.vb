#Region " Imported Namespaces "

Imports System.ComponentModel

Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Xml.XPath
Imports System.Web.HttpUtility
Imports System.Resources
Imports System.Resources.ResXResourceReader
Imports System.Resources.ResXResourceWriter
Imports System.Drawing.Imaging
Imports System.Security.Principal
Imports System.Security.Permissions
Imports LogiSphere.Investigator

#End Region

Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
