namespace quameVik.CoreFoundation {
    // The main program of each edition sits in the app folder as <RunType>.exe.
    public enum RunType {
        Welmero,
        tbAnyDroid,
        dorrimex,
        dorrimex7,
        tbIPhoneZone,
        Android
    }

    public enum LanguageType {
    }
}
