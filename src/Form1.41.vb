#Region "Imports"
Imports System.Runtime.InteropServices
Imports iManage.Work.Tools.Host
Imports System.IO
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports MisaTor.CSVMetadata
Imports Microsoft.Office.Interop.Outlook
Imports System.Security.Principal
Imports System.Threading
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Rar
Imports SharpCompress.Common
Imports System.Web
Imports System.Web.Script.Serialization
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.WindowsAPICodePack.Shell
Imports SharpCompress
Imports SharpCompress.Writers.Zip

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"
    ''' <summary>
    ''' Holds a background Thread as a form-level field, so it stays reachable after any single
    ''' method returns; it is Nothing until assigned.
    ''' </summary>
    Private calculationThread As Thread
    ''' <summary>
    ''' Form-level cancellation flag, readable from any method of the form; as a Boolean field it
    ''' starts False until something sets it.
    ''' </summary>
    Private cancelCalculation As Boolean

#End Region

End Class
