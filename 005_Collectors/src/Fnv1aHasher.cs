/*
 * Computes a 32-bit FNV-1a hash of a string by XORing each UTF-16 char, then multiplying by the
 * prime with wraparound.
 */
using System;

internal sealed class Fnv1aHasher
{
    private const UInt32 FNV_PRIME_32 = 16777619;
    private const UInt32 FNV1_OFFSET_BASIS_32 = 2166136261;
    private const UInt32 FNV2_OFFSET_BASIS_32 = 0;

    internal static UInt32 ComputeHash(string str) {
        UInt32 hash = FNV2_OFFSET_BASIS_32;
        // Null skips the loop and returns 0; an empty string returns the offset basis.
        if (str != null)
        {
            hash = FNV1_OFFSET_BASIS_32;
            for (int i = 0; i < str.Length; i++)
                hash = (UInt32)(((UInt32)str[i] ^ hash) * FNV_PRIME_32);
        }
        return hash;
    }
}
