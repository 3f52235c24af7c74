// Stand-in for the dictation service's dictation endpoints (PROTOCOL sections 6-9, recognition parts of 11/12).
static class DictationApi { public static void Map(WebApplication app) { } }
