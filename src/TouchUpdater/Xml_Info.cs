/*
 * One update entry from the feed or the upgrade list file; every field starts empty rather than
 * null.
 */
using System;

namespace TouchUpdater
{
    class Xml_Info
    {
        public String InstallFile = "";
        public String Version = "";
        public String Type = "";
        public String GUID = "";
        public String ZipPath = "";
        public String InstallerPath = "";
    }
}
