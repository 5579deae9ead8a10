Imports System.IO
Imports System.Xml
Imports Jalvelin.Oasis

''' <summary>
''' Simulates a console without hardware: the configuration file given (by default the
''' Oasis_Simulation.xml beside this program) is put into the product data folder, Oasis answers
''' it as replies, and each reply and error is printed, then the state the replies describe.
''' </summary>
Module Program
    Private ReadOnly State As New XmlDocument

    Sub Main(ByVal args As String())
        Dim configFile As String = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "Oasis_Simulation.xml"))
        Dim configHome As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Jalvelin/Oasis")
        Directory.CreateDirectory(configHome)
        File.Copy(configFile, Path.Combine(configHome, "Oasis_Simulation.xml"), True)
        State.LoadXml("<device/>")

        Dim console As New Oasis(False, False)
        AddHandler console.OasisResponseEvent, AddressOf PrintReply
        AddHandler console.OasisError, Sub(sender, title, message) System.Console.WriteLine(title & ": " & message)
        console.Init()
        console.SimulationActive = True
        console.Close()
        State.Save(System.Console.Out)
        System.Console.WriteLine()
    End Sub

    Private Sub PrintReply(ByRef reply As StatusResponse)
        System.Console.WriteLine("reply " & reply.GetType().Name)
        reply.ToXML(State.DocumentElement, State)
    End Sub
End Module
