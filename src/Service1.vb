' Windows service that, every ten seconds, starts a worker thread to export customer data. Each
' worker reads dealer, showroom and output-folder settings from ETPOS_Info.xml beside the
' executable, asks a SOAP web service for customer rows, and writes each customer to its own XML
' file. OnStart arms the timer, each Elapsed tick prunes finished threads from myThreadpool before
' launching Customer_Data, and OnStop aborts any threads still running. The settings are instance
' fields that every worker overwrites, and WriteLog records progress and errors.
Imports System.ServiceProcess
Imports System.Threading
Imports System.IO
Imports lanvoNia.WebReference


Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub
    Friend WithEvents TimeRunInterval As System.Timers.Timer
    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Holds every worker Thread started by the timer so OnStop can abort them; an entry is removed
    ''' only after its thread is no longer alive.
    ''' </summary>
    Dim myThreadpool As New ArrayList
    Dim bFirstPool As Boolean
    Dim dealer_id, showroom_id As Integer
    Dim location As String

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TimeRunInterval = New System.Timers.Timer
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        CType(Me.TimeRunInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TimeRunInterval
        '
        Me.TimeRunInterval.Enabled = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(151, 17)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "GroupBox1"
        '
        'Service1
        '
        Me.ServiceName = "Service1"
        CType(Me.TimeRunInterval, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. Processing in the Start 
        ' method should return immediately.


        bFirstPool = True

        TimeRunInterval.Enabled = True
        ' Set to 10000 ms, so a new export run starts every ten seconds whether or not the
        ' previous one has finished.
        TimeRunInterval.Interval = 10000
        TimeRunInterval.Start()

        Me.WriteLog("Export Customer - Export Customer Data Started.")


    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        TimeRunInterval.Stop()
        TimeRunInterval.Enabled = False
        ' Exceptions from aborting a thread are ignored, so one failure does not keep the
        ' remaining threads from being aborted.
        For i As Integer = 0 To myThreadpool.Count - 1
            Try
                CType(myThreadpool.Item(i), Thread).Abort()
            Catch ex As Exception

            End Try
        Next

        Me.WriteLog("Export Customer - Export Customer Data Stoped.")

    End Sub

    Private Sub TimeRunInterval_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimeRunInterval.Elapsed

        ' Walks backwards so RemoveAt does not shift entries that have not been checked yet.
        For i As Integer = myThreadpool.Count - 1 To 0 Step -1
            If Not CType(myThreadpool.Item(i), Thread).IsAlive Then myThreadpool.RemoveAt(i)
        Next
        Dim mythread As New System.Threading.Thread(AddressOf Customer_Data)
        mythread.Name = "Thread" & myThreadpool.Count
        myThreadpool.Add(mythread)
        mythread.Start()

    End Sub

    Public Sub GetXML_Info()
        Dim myDataSet As DataSet = New DataSet()

        Dim SettingXML As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ETPOS_Info.xml")
        ' If the file is missing, the DataSet has no tables, so Tables(0) throws and the Catch in
        ' Customer_Data logs the error.
        If File.Exists(SettingXML) = True Then
            myDataSet.ReadXml(SettingXML, XmlReadMode.ReadSchema)
        End If

        ' Every row is read, so when there are several rows the values from the last one win.
        For Each row As DataRow In myDataSet.Tables(0).Rows
            dealer_id = row("Dealer_id")
            showroom_id = row("Showroom_id")
            location = row("Location")
        Next
    End Sub

    Public Sub Customer_Data()


        Try

            GetXML_Info()

            Dim proxy As New lanvoNia.WebReference.Service1
            Dim ds As DataSet = proxy.get_ObrenorData(dealer_id, showroom_id)

            If Not ds.Tables(0).Rows.Count = 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim customer_name As String
                    ' Builds the file name as last name, space, first name; for example "Smith"
                    ' and "A/B" become "Smith A_B" after the replacements below.
                    customer_name = row("Last_name") + " " + row("First_name")
                    customer_name = customer_name.Replace("/", "_")
                    For Each invalidChar As Char In Path.GetInvalidFileNameChars()
                        customer_name = customer_name.Replace(invalidChar, "_"c)
                    Next

                    ' Clone copies the table structure without rows, so each file holds only this
                    ' imported row; customers with the same name write to the same path, and the
                    ' later file replaces the earlier one.
                    Dim customer As DataSet = ds.Clone()
                    customer.Tables(0).ImportRow(row)
                    customer.WriteXml(location & "\" & customer_name & ".xml", XmlWriteMode.IgnoreSchema)

                Next
            End If
        Catch ex As Exception
            Me.WriteLog("Error:" & ex.Message)
            Thread.CurrentThread.Abort()
        End Try

    End Sub

    Private Function WriteLog(ByVal strData As String) As Boolean

        Dim logFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Exportlog.Log")
        If File.Exists(logFile) = True Then
            Dim fileCreationTime As DateTime = System.IO.File.GetCreationTime(logFile)
            Dim iDiff As Integer = DateDiff(DateInterval.Day, fileCreationTime, DateTime.Now)
            ' DateDiff by day counts calendar-day boundaries, so a log created eight or more days
            ' earlier is deleted, and the write below starts a new one.
            If iDiff > 7 Then

                File.Delete(logFile)


            End If
        End If

        Dim sw As StreamWriter

        strData = "[ " & DateTime.Now.ToString & " ] " & strData & vbCrLf
        ' The file is opened in append mode; any failure to write is swallowed, and the function
        ' still returns True.
        Try
            sw = New StreamWriter(logFile, True)
            sw.Write(strData)

            sw.Close()

        Catch ex As Exception


        End Try


        Return True

    End Function
End Class
