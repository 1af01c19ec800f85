/*
 * Plain record pairing a file's full path with its relative folder inside the cabinet.
 */
namespace Beldavia.CabDotNet {
    public class cabfileclass {
        public string filename = "";
        public string pathname = "";
    }
}
