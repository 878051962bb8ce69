Imports pelnevio.WPFControls
Imports pelnevio.Framework.GUI
