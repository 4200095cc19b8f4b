// Example of RMCLinkNET: connects to a controller over Ethernet, prints axis 0's travel limits and
// actual position, writes an L register and reads it back, saves a controller image to a file and
// disconnects.
// Usage: Example HOST [RMC70|RMC150]
using System;
using RMCLinkNET;

class Example
{
    static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.Error.WriteLine("Usage: Example HOST [RMC70|RMC150]");
            return 2;
        }
        try
        {
            DeviceType devType = args.Length > 1 ? (DeviceType)Enum.Parse(typeof(DeviceType), args[1]) : DeviceType.RMC70;
            int parameters = devType == DeviceType.RMC150 ? (int)FileNumber150.fn150ParameterAxis0 : (int)FileNumber70.fn70ParameterAxis0;
            int variables = (int)FileNumber70.fn70VarCurValues;
            using (RMCLink rmc = RMCLink.CreateEthernetLink(devType, args[0]))
            {
                rmc.Connect();

                float[] limits = new float[2];
                rmc.ReadFFile(parameters, 92, limits, 0, 2);
                float[] position = new float[1];
                rmc.ReadFFile((int)FileNumber70.fn70StatusAxis0, 8, position, 0, 1);
                Console.WriteLine("Axis 0: travel limits {0} to {1}, actual position {2}", limits[1], limits[0], position[0]);

                rmc.WriteLFile(variables, 0, new[] { 0x1234 }, 0, 1);
                int[] value = new int[1];
                rmc.ReadLFile(variables, 0, value, 0, 1);
                Console.WriteLine("Variable 0: 0x{0:X}, bits 4 to 11: 0x{1:X}", value[0], rmc.ReadBitField(variables, 0, 4, 8));

                rmc.ReadImageToFile(0, "controller.img");
                Console.WriteLine("Controller image saved to controller.img");
                rmc.Disconnect();
            }
            return 0;
        }
        catch (Exception e)
        {
            Console.Error.WriteLine(e.Message);
            return 1;
        }
    }
}
