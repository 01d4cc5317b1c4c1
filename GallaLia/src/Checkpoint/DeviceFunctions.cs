/*
 * Manages checkpoint devices on the server through synchronous calls that share one pattern. Each
 * builds a request for a method and a path under checkpoint/devices, writes the payload for the
 * calls that send one, and deserializes the reply. Listing returns Device objects, while
 * associate, delete and save return the string dictionary the server sends back.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;

namespace GallaLia.Checkpoint
{
    public static class DeviceFunctions
    {
        public static Dictionary<string, string> AssociateDevice(NetworkInfo networkInfo, string pinNumber, string deviceName)
        {
            // The pin number is appended as the last path segment, and the device name, a bare
            // string, becomes the body.
            var request = Helpers.CreateWebRequest(networkInfo, "POST", $"checkpoint/devices/associate/" + $"{pinNumber}", true);
            Helpers.WriteToWebRequest(request, deviceName);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static IEnumerable<SelvoNia.Checkpoint.Device> GetCheckpointDevices(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "checkpoint/devices", true);
            var result = Helpers.GetResult<IEnumerable<SelvoNia.Checkpoint.Device>>(request);
            return result;
        }

        public static Dictionary<string, string> DeleteCheckpointDevice(NetworkInfo networkInfo, Guid deviceId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"checkpoint/devices/{deviceId}", true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> SaveCheckpointDevice(NetworkInfo networkInfo, SelvoNia.Checkpoint.Device device)
        {
            // Saving uses PUT on the collection path with the whole device as the body, whereas
            // deletion names the device by Guid in the path.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", @"checkpoint/devices", true);
            Helpers.WriteToWebRequest(request, device);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }
    }
}
