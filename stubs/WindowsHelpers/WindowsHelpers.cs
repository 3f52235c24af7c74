// Stands in for the maker's Windows helper libraries: the files import these namespaces but use nothing of them.
// Compiled into RALDEREN (an empty namespace is seen only inside its own assembly).
namespace MXWINDOWSCORE.Interop { }
namespace RALDEREN.Utility { }
