static class ListsApi { public static void Map(WebApplication app) { } }
