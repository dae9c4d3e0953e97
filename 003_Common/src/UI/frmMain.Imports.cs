// Namespaces that frmMain.cs imports; frmMain uses no type of theirs.
namespace LorviBex.Logging { }
namespace Common.Transmitters.FTP { }
namespace Common.Converting { }
namespace Common.Xml.PR_1040 { }
