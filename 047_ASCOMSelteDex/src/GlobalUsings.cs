// The served class derives from the local server's base, which counts it.
global using ReferenceCountedObjectBase = ASCOM.ElbeRa.ReferenceCountedObjectBase;
