/*
 * Protects and restores strings as byte arrays, and produces SHA-1 text for the assembly file of a
 * type or for a file path.
 */
using System;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Biometricos
{
    public interface ISecureTool
    {
        byte[] ConvertStringToProtectedData(string plainText);

        string ConvertProtectedDataToString(byte[] protectedData);

        string getHashSHA1Assembly(Type type);

        string GetFileHashSHA1(string filePath);
    }
}
