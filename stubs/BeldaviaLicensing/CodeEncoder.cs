// Stands in for the licence code encoder that BeldaviaCabDotNet's wincab.cs calls. The encoder is not shipped and
// is not written here: Encode always throws, and the caller's EncodeCode turns that into "", which
// never equals the hidden licence value, so the licence check keeps refusing.
using System;

namespace Licensing {
    public static class CodeEncoder {
        public static string Encode(string key, string text) {
            throw new NotSupportedException("The licence code encoder is not shipped.");
        }
    }
}
