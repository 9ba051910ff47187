/*
 * Builds a device-limited license for a component: a dash-separated hex serial made from
 * character-code sums of the customer name, the component name and the fixed word "Calrilix", plus
 * a SHA-512 hash tying hardware info, component and serial together. generateLicenseFiles writes
 * the hash to a .lic file and the serial to a .sn file; getMaxNumberOfDevices later reads that .sn
 * file and recovers the device count from its first field. Every code comes from getLetterList
 * feeding sumLetters.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Security.Cryptography;
using System.IO;
using Microsoft.VisualBasic;

namespace LicenseGenerator
{
    public class Generator
    {
        /// <summary>
        /// Hashes the UTF-8 bytes with SHA-512 and returns Base64, so the 64-byte digest always
        /// becomes an 88-character string.
        /// </summary>
        public static string GenerateHash(string source)
        {
            SHA512Managed sha = new SHA512Managed();
            byte[] srcArr = UTF8Encoding.UTF8.GetBytes(source);
            byte[] hashed = sha.ComputeHash(srcArr);
            return Convert.ToBase64String(hashed);
        }
        /// <summary>
        /// Each of the six fields adds numberOfDevices to a sum and is written as lowercase hex
        /// with no padding, so field lengths vary with the input.
        /// </summary>
        public static string GenerateSerial(string customer, string component, int numberOfDevices)
        {
            int vowel = 0;
            int consonant = 0;
            // sumLetters adds into the ref variables rather than resetting them, so each pair must
            // start at zero.
            int componentCode = sumLetters(getLetterList(component), ref vowel, ref consonant);
            int calrilixVowel = 0;
            int calrilixConsonant = 0;
            int calrilixCode = sumLetters(getLetterList("Calrilix"), ref calrilixVowel, ref calrilixConsonant);
            int customerVowel = 0;
            int customerConsonant = 0;
            int customerCode = sumLetters(getLetterList(customer), ref customerVowel, ref customerConsonant);
            // "Calrilix" sums to 824, so with 5 devices this field is 824 + 5 + 1 = 830, written
            // "33e"; getMaxNumberOfDevices inverts exactly this field.
            string calrilix_cons = Convert.ToString(calrilixCode + numberOfDevices + 1, 16);
            string component_cons = Convert.ToString(componentCode + customerCode + numberOfDevices, 16);
            string calrilix_vow= Convert.ToString(calrilixVowel + numberOfDevices, 16);
            string customer_cons = Convert.ToString(vowel + customerVowel + numberOfDevices, 16);
            string customer_vow = Convert.ToString(calrilixConsonant + numberOfDevices, 16);
            string component_vow = Convert.ToString(consonant + customerConsonant + numberOfDevices, 16);
            return string.Format("{0}-{1}-{2}-{3}-{4}-{5}", calrilix_cons, component_cons, calrilix_vow, customer_cons, customer_vow, component_vow);
        }
        public static void generateLicenseFiles(string hwInfo, string customer, string component, int numberOfDevices, string path)
        {
            // FileMode.Create overwrites any existing file, and the name is path, a backslash and
            // the component name.
            FileStream fs = new FileStream(path + "\\" + component + ".lic", FileMode.Create, FileAccess.Write);
            string serialNumber = GenerateSerial(customer, component, numberOfDevices);
            // The inner hash of hwInfo is concatenated with component and serial and hashed again,
            // so a change to any of the three changes the .lic content.
            byte[] tempBytes = UTF8Encoding.UTF8.GetBytes(GenerateHash(GenerateHash(hwInfo) + component + serialNumber));
            fs.Write(tempBytes, 0, tempBytes.Length);
            fs.Flush();
            fs.Close();
            fs = new FileStream(path + "\\" + component + ".sn", FileMode.Create, FileAccess.Write);
            tempBytes = UTF8Encoding.UTF8.GetBytes(GenerateSerial(customer, component, numberOfDevices));
            fs.Write(tempBytes, 0, tempBytes.Length);
            fs.Flush();
            fs.Close();
        }
        public static int getMaxNumberOfDevices(string component)
        {
            int licNr = 0;
            int vowel = 0;
            int consonant = 0;
            int componentCode = sumLetters(getLetterList(component), ref vowel, ref consonant);
            int calrilixVowel = 0;
            int calrilixConsonant = 0;
            int calrilixCode = sumLetters(getLetterList("Calrilix"), ref calrilixVowel, ref calrilixConsonant);
            // Reads from the current working directory, not from the path given to
            // generateLicenseFiles; with no file the result is 0.
            if (new FileInfo(component + ".sn").Exists)
            {
                StreamReader sr = new StreamReader(component + ".sn");
                string serialNumber = sr.ReadToEnd();
                sr.Close();
                // temp is the first field; the next three steps strip fields one and two and then
                // everything from the following dash, leaving the third field in temp2.
                string temp = serialNumber.Remove(serialNumber.IndexOf("-"));
                string temp2 = serialNumber.Remove(0, serialNumber.IndexOf("-") + 1);
                temp2 = temp2.Remove(0, temp2.IndexOf("-") + 1);
                temp2 = temp2.Remove(temp2.IndexOf("-"));
                int licCalrilix = int.Parse(temp, System.Globalization.NumberStyles.HexNumber);
                int licComponent = int.Parse(temp2, System.Globalization.NumberStyles.HexNumber);
                licNr = licCalrilix - calrilixCode - 1;
            }
            return licNr;
        }
        private static List<int> getLetterList(string txt)
        {
            List<int> letterList = new List<int>();
            foreach (char letter in txt)
            {
                // Strings.Asc turns each character into its numeric code, which sumLetters adds
                // up.
                letterList.Add(Strings.Asc(letter));
            }
            return letterList;
        }
        private static int sumLetters(List<int> list, ref int vowel, ref int consonant)
        {
            int sum = 0;
            foreach (int letterCode in list)
            {
                sum = sum + letterCode;
                // Only a, e, i, o and u in either case count as vowels; y, digits, spaces and
                // every other character go to the consonant sum.
                if (Strings.Chr(letterCode) == 'a' || Strings.Chr(letterCode) == 'A' || Strings.Chr(letterCode) == 'e' || Strings.Chr(letterCode) == 'E' || Strings.Chr(letterCode) == 'i' || Strings.Chr(letterCode) == 'I' || Strings.Chr(letterCode) == 'o' || Strings.Chr(letterCode) == 'O' || Strings.Chr(letterCode) == 'u' || Strings.Chr(letterCode) == 'U')
                    vowel = vowel + letterCode;
                else
                    consonant = consonant + letterCode;
            }
            return sum;
        }
    }
}
