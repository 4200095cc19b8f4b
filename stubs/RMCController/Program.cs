// Stand-in for an RMC70, RMC100 or RMC150 motion controller, a device that cannot be had here. It
// listens on 127.0.0.1 and answers the line protocol of the link server stand-in (stubs/RMCLinkServer.cs).
// It holds 32-bit registers by file and element: the variables (file 56), and the status file
// (8 + axis, 0 + axis on an RMC100) and the parameter file (12 + axis on an RMC70, 16 + axis on an
// RMC100, 24 + axis on an RMC150) of each axis.
// Each axis' actual position (status element 8, a float) moves between its travel limits
// (parameter elements 92 and 93) at a rate of its own. Its image is all its registers, file by file.
// Usage: RMCController RMC70|RMC100|RMC150 [port]; the port defaults to the setting RMCLINK_PORT,
// else 5050, and 0 picks a free one. It prints the port once it is listening.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

class Program
{
    const int ElementsPerFile = 128;
    static readonly SortedDictionary<int, int[]> files = new SortedDictionary<int, int[]>();
    static readonly Stopwatch clock = Stopwatch.StartNew();
    static string deviceType;
    static int axes;
    static int statusBase;
    static int parameterBase;

    static void Main(string[] args)
    {
        deviceType = args.Length > 0 ? args[0] : "";
        if (deviceType != "RMC70" && deviceType != "RMC100" && deviceType != "RMC150")
        {
            Console.Error.WriteLine("Usage: RMCController RMC70|RMC100|RMC150 [port]");
            Environment.Exit(2);
        }
        axes = deviceType == "RMC70" ? 4 : deviceType == "RMC100" ? 8 : 16;
        statusBase = deviceType == "RMC100" ? 0 : 8;
        parameterBase = deviceType == "RMC70" ? 12 : deviceType == "RMC100" ? 16 : 24;
        files[56] = new int[ElementsPerFile]; // current values of the variables
        for (int axis = 0; axis < axes; axis++)
        {
            files[statusBase + axis] = new int[ElementsPerFile];
            int[] parameters = files[parameterBase + axis] = new int[ElementsPerFile];
            parameters[92] = Bits(100f + 20 * axis);
            parameters[93] = Bits(-20f - 10 * axis);
        }

        string setting = Environment.GetEnvironmentVariable("RMCLINK_PORT");
        int port = args.Length > 1 ? int.Parse(args[1]) : string.IsNullOrEmpty(setting) ? 5050 : int.Parse(setting);
        TcpListener listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("{0} stand-in listening on 127.0.0.1 port {1}", deviceType, ((IPEndPoint)listener.LocalEndpoint).Port);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    static void Serve(TcpClient client)
    {
        using (client)
        {
            try
            {
                StreamReader reader = new StreamReader(client.GetStream());
                StreamWriter writer = new StreamWriter(client.GetStream()) { NewLine = "\n", AutoFlush = true };
                string request;
                while ((request = reader.ReadLine()) != null)
                {
                    lock (files)
                        writer.WriteLine(Answer(request.Trim().Split(' ')));
                }
            }
            catch (IOException)
            {
                // The client went away.
            }
        }
    }

    static string Answer(string[] request)
    {
        MoveAxes();
        try
        {
            switch (request[0])
            {
                case "TYPE":
                    return "OK " + deviceType;
                case "PING":
                    return "OK";
                case "READ":
                    {
                        int[] file = Registers(request[1], request[2], request[3]);
                        if (file == null)
                            return "ERR BAD_ADDRESS";
                        int element = int.Parse(request[2]);
                        return "OK " + string.Join(" ", file.Skip(element).Take(int.Parse(request[3])));
                    }
                case "WRITE":
                    {
                        int[] file = Registers(request[1], request[2], (request.Length - 3).ToString());
                        if (file == null)
                            return "ERR BAD_ADDRESS";
                        int element = int.Parse(request[2]);
                        for (int i = 3; i < request.Length; i++)
                            file[element + i - 3] = int.Parse(request[i]);
                        return "OK";
                    }
                case "IMAGE":
                    return "OK " + string.Join(" ", files.Values.SelectMany(file => file));
                case "LOAD":
                    {
                        // The flags (request[1]) change nothing here.
                        int[] image = new int[request.Length - 2];
                        bool wellFormed = image.Length == files.Count * ElementsPerFile;
                        for (int i = 0; wellFormed && i < image.Length; i++)
                            wellFormed = int.TryParse(request[i + 2], out image[i]);
                        if (!wellFormed)
                            return "ERR BAD_IMAGE";
                        int index = 0;
                        foreach (int[] file in files.Values)
                            for (int element = 0; element < file.Length; element++)
                                file[element] = image[index++];
                        return "OK";
                    }
            }
        }
        catch (Exception e) when (e is FormatException || e is IndexOutOfRangeException || e is OverflowException)
        {
            // Falls through to the answer for a request it does not understand.
        }
        return "ERR BAD_REQUEST";
    }

    /// <summary>
    /// The file that holds elements element to element + count - 1, or null.
    /// </summary>
    static int[] Registers(string file, string element, string count)
    {
        int[] registers;
        int first = int.Parse(element), length = int.Parse(count);
        if (!files.TryGetValue(int.Parse(file), out registers) || first < 0 || length < 1 || first + length > registers.Length)
            return null;
        return registers;
    }

    /// <summary>
    /// Sets each axis' actual position for the present time: axis N swings between its limits N + 1
    /// times in 8 seconds, so any two axes trace a closed figure.
    /// </summary>
    static void MoveAxes()
    {
        double seconds = clock.Elapsed.TotalSeconds;
        for (int axis = 0; axis < axes; axis++)
        {
            int[] parameters = files[parameterBase + axis];
            float positive = Float(parameters[92]);
            float negative = Float(parameters[93]);
            double swing = Math.Sin(2 * Math.PI * (axis + 1) * seconds / 8 + axis);
            float position = (float)((positive + negative) / 2 + (positive - negative) / 2 * swing);
            files[statusBase + axis][8] = Bits(position);
        }
    }

    static int Bits(float value)
    {
        return BitConverter.ToInt32(BitConverter.GetBytes(value), 0);
    }

    static float Float(int bits)
    {
        return BitConverter.ToSingle(BitConverter.GetBytes(bits), 0);
    }
}
