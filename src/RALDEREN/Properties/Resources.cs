// The cue sounds InsertAudioResource and the expert/realtime paths mix into a dictation: raw 16 kHz 16-bit mono PCM,
// short tones shipped as data (Properties/Cues/*.raw, embedded in the assembly).
using System.IO;

namespace RALDEREN.Properties
{
    public static class Resources
    {
        public static byte[] nextfield { get { return Load("nextfield"); } }
        public static byte[] nextcheck { get { return Load("nextcheck"); } }
        public static byte[] prevcheck { get { return Load("prevcheck"); } }
        public static byte[] prevfield { get { return Load("prevfield"); } }

        private static byte[] Load(string strName)
        {
            using (Stream s = typeof(Resources).Assembly.GetManifestResourceStream("RALDEREN.Properties.Cues." + strName + ".raw"))
            using (MemoryStream ms = new MemoryStream())
            {
                s.CopyTo(ms);
                return ms.ToArray();
            }
        }
    }
}
