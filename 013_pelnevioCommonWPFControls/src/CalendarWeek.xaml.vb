Imports pelnevio.Common.Logging
