static class ShortcutApi { public static void Map(WebApplication app) { } }
