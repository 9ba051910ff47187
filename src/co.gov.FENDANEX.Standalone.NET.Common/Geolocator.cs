/*
 * Finds the machine's position by running a PowerShell script that starts the System.Device
 * GeoCoordinateWatcher and prints either latitude and longitude on two lines or "Unknown".
 * GetStatusGPS and GetLocation each start their own powershell process with the same script and
 * block until it exits. GetDistance is plain arithmetic on two coordinate pairs.
 */
using System.Diagnostics;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Geolocalizacion;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    public class Geolocator
    {
        // This is an implementation for a SO that supports powershell recommended for Windows.
        public static bool GetStatusGPS()
        {
            // Waits until the watcher is Ready, permission is denied or location is turned off;
            // with no result the script prints "Unknown".
            string script = @"
                Add-Type -AssemblyName System.Device;
                $geoWatcher = New-Object System.Device.Location.GeoCoordinateWatcher;
                $geoWatcher.Start();
                while ($geoWatcher.Status -ne 'Ready') { if ($geoWatcher.Permission -eq 'Denied' -or $geoWatcher.Status -eq 'Disabled') { break } 
                    Start-Sleep -Seconds 1
                }
                $coord = $geoWatcher.Position.Location;
                if ($coord.IsUnknown -eq $false) {
                    Write-Output ""$($coord.Latitude)""
                    Write-Output ""$($coord.Longitude)""
                } else {
                    Write-Output ""Unknown""
                }";

            using Process process = Process.Start(new ProcessStartInfo
            {
                FileName = "powershell",
                Arguments = $"-NoProfile -ExecutionPolicy Bypass -Command \"{script}\"",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            });

            // Both streams are read to the end before WaitForExit, so the call returns only after
            // the script, including its once-a-second wait for the watcher, has finished.
            string output = process.StandardOutput.ReadToEnd();
            string error = process.StandardError.ReadToEnd();
            process.WaitForExit();

            // True only when PowerShell wrote nothing to standard error and printed something
            // other than "Unknown". The coordinate lines are not parsed here.
            if (string.IsNullOrWhiteSpace(error) && output.Trim() != "Unknown")
            {
                return true;
            }

            return false;
        }

        // This is an implementation for a SO that supports powershell recommended for Windows.
        public static Coordenadas GetLocation()
        {
            // Same script as in GetStatusGPS, so both methods read the same output format.
            string script = @"
                Add-Type -AssemblyName System.Device;
                $geoWatcher = New-Object System.Device.Location.GeoCoordinateWatcher;
                $geoWatcher.Start();
                while ($geoWatcher.Status -ne 'Ready') { if ($geoWatcher.Permission -eq 'Denied' -or $geoWatcher.Status -eq 'Disabled') { break } 
                    Start-Sleep -Seconds 1
                }
                $coord = $geoWatcher.Position.Location;
                if ($coord.IsUnknown -eq $false) {
                    Write-Output ""$($coord.Latitude)""
                    Write-Output ""$($coord.Longitude)""
                } else {
                    Write-Output ""Unknown""
                }";

            using Process process = Process.Start(new ProcessStartInfo
            {
                FileName = "powershell",
                Arguments = $"-NoProfile -ExecutionPolicy Bypass -Command \"{script}\"",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            });

            string output = process.StandardOutput.ReadToEnd();
            string error = process.StandardError.ReadToEnd();
            process.WaitForExit();

            // Any standard-error text or an "Unknown" result yields null rather than an exception.
            if (!string.IsNullOrWhiteSpace(error) || output.Trim() == "Unknown")
            {
                return null;
            }

            // Splitting on both CRLF and LF and dropping empty entries leaves one entry per
            // printed value: latitude first, then longitude.
            string[] lines = output.Trim().Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries);

            // double.TryParse here uses the current culture. Fewer than two lines, or a value that
            // does not parse, also yields null.
            if (lines.Length >= 2 && double.TryParse(lines[0], out double latitude) && double.TryParse(lines[1], out double longitude))
            {
                return new Coordenadas
                {
                    latitud = latitude,
                    longitud = longitude,
                };
            }

            return null;
        }

        /// <summary>
        /// calculates the get distance
        /// </summary>
        /// <param name="latitud1">The latitud1.</param>
        /// <param name="longitud1">The longitud1.</param>
        /// <param name="latitud2">The latitud2.</param>
        /// <param name="longitud2">The longitud2.</param>
        /// <returns>The distance.</returns>
        public static double GetDistance(double latitud1, double longitud1, double latitud2, double longitud2)
        {
            // Degrees are converted to radians for Math.Sin and Math.Cos.
            double latitudMovil = latitud1 * (Math.PI / 180);
            double longitudMovil = longitud1 * (Math.PI / 180);
            double latitudCelda = latitud2 * (Math.PI / 180);
            double longitudCelda = longitud2 * (Math.PI / 180);
            double dlat = latitudCelda - latitudMovil;
            double dlong = longitudCelda - longitudMovil;
            // Haversine formula: asin holds sin²(Δlat/2) + cos(lat1)·cos(lat2)·sin²(Δlon/2), and
            // aatang below is the central angle between the points.
            double asin = Math.Pow(Math.Sin(dlat / 2), 2) + Math.Cos(latitudMovil) * Math.Cos(latitudCelda) * Math.Pow(Math.Sin(dlong / 2), 2);
            double aatang = 2 * Math.Atan2(Math.Sqrt(asin), Math.Sqrt(1 - asin));
            // 6371000 is the mean Earth radius in metres. E.g. from (0, 0) to (0, 1): dlong is
            // 0.0174533 rad, asin is 7.615e-5 and aatang is 0.0174533, giving about 111,195 m.
            return 6371000 * aatang; // distancia en metros
        }
    }
}
