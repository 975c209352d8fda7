// Focuser and Rotator are served classes: their counting goes through the local server.
global using ReferenceCountedObjectBase = ASCOM.ElbeRa.ReferenceCountedObjectBase;
global using Server = ASCOM.ElbeRa.Server;
