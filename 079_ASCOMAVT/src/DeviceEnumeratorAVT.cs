/*
 * Lists the cameras that UniControl reports, rescanning for a short while when none appear. Each
 * camera is opened so that its vendor, model and serial can be copied into a Device record, with
 * Index set to its position in the final scan.
 */
using System;
using System.Collections.Generic;
using AlliedVisionTech.UniControlNet;
using System.Threading;

namespace ASCOM.AVT
{
    public static class DeviceEnumeratorAVT
    {
        public class Device
        {
            public string Name;
            public uint Index;
            public string Model;
            public string Serial;
        }

        public static List<Device> EnumerateDevices()
        {
            List<Device> list = new List<Device>();
            UniCamera[] scannedCameras = UniControl.GetCameras();

            UniCamera oneCamera;

            int _nofCamerasToOpen = scannedCameras.Length;
            Console.WriteLine("Camera count in enumerator : " + scannedCameras.Length.ToString());
            // Runs only while the count is zero: up to 10 rescans 200 ms apart, so at most about 2
            // seconds of waiting. It stops at the first scan that finds any camera.
            for (int i = 0; _nofCamerasToOpen == 0 && i < 10; i++)
            {
                Thread.Sleep(200);
                scannedCameras = UniControl.GetCameras();
                _nofCamerasToOpen = scannedCameras.Length;
                Console.WriteLine("Camera count in enumerator : " + scannedCameras.Length.ToString());
            }
            for (uint c = 0; c < _nofCamerasToOpen; ++c)
            {
                oneCamera = scannedCameras[c];
                // Open is called before VendorName, ModelName and SerialNumber are read.
                oneCamera.Open();
                Console.WriteLine(oneCamera.VendorName.ToString() + " - " + oneCamera.ModelName.ToString() + " " + oneCamera.SerialNumber.ToString());
                Device d = new Device();
                d.Name = oneCamera.VendorName.ToString();
                d.Model = oneCamera.ModelName.ToString();
                d.Serial = oneCamera.SerialNumber.ToString();
                // Index is the position in the last scan array, e.g. 0 for the first camera found.
                d.Index = c;
                list.Add(d);
            }

            return list;

        }
    }
}
