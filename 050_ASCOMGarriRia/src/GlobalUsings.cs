// The driver is a served class: its counting goes through the local server.
global using ReferenceCountedObjectBase = ASCOM.ElbeRa.ReferenceCountedObjectBase;
