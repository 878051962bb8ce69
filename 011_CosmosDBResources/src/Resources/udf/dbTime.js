// The database clock in milliseconds since 1970-01-01 (UTC); _INF.Timestamp and keepSessionAlive use the same clock.
function dbTime() {
    return Date.now();
}
