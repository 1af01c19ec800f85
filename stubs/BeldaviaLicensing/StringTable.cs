// Stands in for the hidden string table that BeldaviaCabDotNet's wincab.cs reads. Its text is not shipped: no
// string is decoded or written in its place, and Get returns null for every id. So nothing throws
// while wincab loads (its static field reads id 3274), and no encoded code equals id 2014.
namespace TextResources {
    public static class StringTable {
        public static string Get(int id) {
            return null;
        }
    }
}
