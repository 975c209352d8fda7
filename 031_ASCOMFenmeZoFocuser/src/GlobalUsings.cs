// The focuser is a served class: its counting and debug markers go through the local server.
global using ReferenceCountedObjectBase = ASCOM.ElbeRa.ReferenceCountedObjectBase;
global using Server = ASCOM.ElbeRa.Server;
