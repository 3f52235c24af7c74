static class SettingsApi { public static void Map(WebApplication app) { } }
