using System;
using EVTARIX.ProFramework.DeviceCommunication.Communication;

namespace DeviceControlExample
{
    /// <summary>
    /// Does what the DeviceControl application does with the library: connects to the I2C device
    /// at the address given as argument (hex with 0x, or decimal), then uses its registers and GPIO.
    /// </summary>
    class Program
    {
        static int Main(string[] args)
        {
            string arg = args.Length > 0 ? args[0] : "0x48";
            uint address = Convert.ToUInt32(arg, arg.StartsWith("0x") ? 16 : 10);
            if (!IOProxy.Init(IOProxy.DriverType.I2C, address))
            {
                Console.WriteLine("Init failed: " + IOProxy.LastError);
                return 1;
            }
            Console.WriteLine("Device address: " + IOProxy.PrintDeviceAddress());
            Console.WriteLine("Firmware: " + IOProxy.GetFirmwareVersion());
            IOProxy.Write(0x10, new byte[] { 0x12, 0x34 });
            Console.WriteLine("Register 0x10: " + BitConverter.ToString(IOProxy.Read(0x10, 2)));
            Console.WriteLine("GPIO register: 0x{0:X2}", IOProxy.ReadGPIORegister());
            return 0;
        }
    }
}
