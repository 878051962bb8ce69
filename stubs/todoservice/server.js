'use strict';
// Stand-in for the todo web service (the backend that 019 TodoConnectClient talks to with the
// messages of 008) and for the identity server that 011 CosmosDBResources.Security.GetClientToken
// asks for a client-credentials token. It answers on 127.0.0.1 only, from its own users, projects,
// access points and clients in data.json, and issues Cosmos DB permission tokens through the
// Cosmos DB stand-in's users/permissions REST API. At start it makes the service collection and
// stores its users, projects, access points and resource packages there; login reads the users
// back from it, so a user record that the program saves (a new password) counts at the next login.
// See README.md.
const http = require('http');
const https = require('https');
const crypto = require('crypto');
const fs = require('fs');
const path = require('path');

const PORT = +(process.env.TODOSERVICE_PORT || 5710);
const DATA = process.env.TODOSERVICE_DATA || path.join(__dirname, 'data.json');
// The Cosmos DB stand-in's settings (stubs/cosmosdb: COSMOS_PORT, COSMOS_KEY) are its defaults.
const COSMOS = (process.env.COSMOSDB_ENDPOINT || `https://127.0.0.1:${process.env.COSMOS_PORT || 8081}/`).replace(/\/?$/, '/');
const COSMOS_KEY = process.env.COSMOSDB_KEY || process.env.COSMOS_KEY || 'c3RhbmQtaW4tY29zbW9zLWRiLW1hc3Rlci1rZXktZm9yLXRlc3Rz';
const COSMOS_DB = process.env.COSMOSDB_DATABASE || 'todo.service';
const SERVICE_COLLECTION = 'service.data';
const PK_PATH = '/_INF/PartitionKey';
const TOKEN_LIFETIME_S = 3600;

// A value {"file": "<path>"} in data.json stands for the text of that file beside data.json.
const data = JSON.parse(fs.readFileSync(DATA, 'utf8'), (k, v) => (v && typeof v.file === 'string' &&
  Object.keys(v).length === 1 ? fs.readFileSync(path.join(path.dirname(DATA), v.file), 'utf8') : v));
// Settable by tests through POST /_test/mode; anything not given falls back to data.json.
let mode = {};
const setting = (k) => (k in mode ? mode[k] : data.service[k]);

// ---- message time token, as 008 WebServiceCommunicationBase computes it ----
const SALT = guidBytes('BFF4557C-3A53-4F94-9986-4D4C9091AE86');
function guidBytes(g) { // the byte order of .NET Guid.ToByteArray
  const h = g.replace(/[{}-]/g, '');
  const b = Buffer.from(h, 'hex');
  return Buffer.concat([Buffer.from(b.subarray(0, 4)).reverse(), Buffer.from(b.subarray(4, 6)).reverse(),
    Buffer.from(b.subarray(6, 8)).reverse(), b.subarray(8)]);
}
function timeToken(seed) { // Helpers.TimeToken: SHA-256 of the 8 seed bytes XOR the salt's first 8
  const b = Buffer.alloc(8);
  b.writeBigInt64LE(BigInt(seed));
  for (let i = 0; i < 8; i++) b[i] ^= SALT[i];
  return crypto.createHash('sha256').update(b).digest('hex');
}
const EPOCH_0001_S = 62135596800n; // seconds from 0001-01-01 to 1970-01-01
const nowSeed = () => (BigInt(Date.now()) / 1000n + EPOCH_0001_S).toString();
function checkToken(msg) {
  let seed;
  try { seed = BigInt(msg.TokenSeed); } catch (e) { seed = 0n; }
  if (timeToken(seed) !== msg.Token) throw new HttpError(401, 'Wrong Token');
}
function seal(body, arrival) {
  const sent = new Date();
  const seed = nowSeed();
  return Object.assign({ RequestArrivalTime: arrival, ResponseSentTime: sent.toISOString(),
    TokenSeed: seed, Token: setting('badToken') ? timeToken(BigInt(seed) + 1n) : timeToken(seed) }, body);
}
class HttpError extends Error { constructor(status, msg) { super(msg); this.status = status; } }

// ---- users, projects and access points ----
// A user's PasswordHash is the login token (SpicyHashService.GetHash of password and salt) with
// one of the installation's peppers applied (ApplyPepper: the token's bytes and a zero byte XOR
// the pepper, hashed again), as 016 EscalatingPasswordChecker matches it.
function peppered(token, pepper) {
  const b = Buffer.alloc(Math.floor(token.length / 2) + 1);
  Buffer.from(token, 'hex').copy(b);
  const p = guidBytes(pepper);
  for (let i = 0; i < b.length; i++) b[i] ^= p[i % p.length];
  return crypto.createHash('sha256').update(b).digest('hex');
}
const passwordMatches = (u, token) => data.service.peppers.some((p) => peppered(String(token || ''), p) === u.PasswordHash);
// the current version of a user in service.data whose value at path is the given one
const currentUser = async (path, value) => (await queryDocs(SERVICE_COLLECTION,
  `SELECT VALUE c._DAT FROM c WHERE c._INF.DefinitionID = @type AND c._INF.DocumentStatus = 1 AND ${path} = @value`,
  [{ name: '@type', value: TYPE_PREFIX + 'FrameworkUser' }, { name: '@value', value }]))[0];
const findUser = (id) => currentUser('c._INF.DocumentID', id);
function projectsOf(user) { // the user's project and all projects below it, as ServiceDB collects them
  const ids = [];
  const walk = (parent) => data.projects.filter((p) => p.ParentID === parent)
    .forEach((p) => { ids.push(p.ObjectID); walk(p.ObjectID); });
  walk(user.ParentID);
  if (data.projects.some((p) => p.ObjectID === user.ParentID)) ids.push(user.ParentID);
  return ids.map((id) => data.projects.find((p) => p.ObjectID === id));
}
const accessInfo = (user) => projectsOf(user).map((p) => ({ Project: p,
  AccessPoints: data.accessPoints.filter((a) => a.ParentID === p.ObjectID) }));
const sessions = new Map(); // userID -> time of the last successful login

// ---- Cosmos DB permission tokens (as 012 CosmosDBAccessProvider.GetNewPermission does) ----
function cosmos(verb, type, link, urlPath, body, headers = {}) {
  const date = new Date().toUTCString();
  const text = `${verb.toLowerCase()}\n${type}\n${link}\n${date.toLowerCase()}\n\n`;
  const sig = crypto.createHmac('sha256', Buffer.from(COSMOS_KEY, 'base64')).update(text).digest('base64');
  const u = new URL(urlPath, COSMOS);
  const lib = u.protocol === 'https:' ? https : http;
  const payload = body ? JSON.stringify(body) : null;
  return new Promise((resolve, reject) => {
    const req = lib.request(u, { method: verb, rejectUnauthorized: false, headers: {
      authorization: encodeURIComponent(`type=master&ver=1.0&sig=${sig}`), 'x-ms-date': date,
      'x-ms-version': '2018-12-31', 'content-type': 'application/json',
      ...(payload ? { 'content-length': Buffer.byteLength(payload) } : {}), ...headers } }, (res) => {
      let s = '';
      res.on('data', (d) => (s += d));
      res.on('end', () => resolve({ status: res.statusCode, body: s ? JSON.parse(s) : null }));
    });
    req.on('error', reject);
    req.end(payload);
  });
}
async function ensure(type, parentLink, id, body) {
  const link = (parentLink ? parentLink + '/' : '') + type + '/' + id;
  let r = await cosmos('GET', type, link, link);
  if (r.status === 404) r = await cosmos('POST', type, parentLink, link.slice(0, link.lastIndexOf('/')), body);
  if (r.status >= 300) throw new Error(`Cosmos DB ${type} ${id}: ${r.status} ${JSON.stringify(r.body)}`);
  return r.body;
}
async function permissionToken(userID, collection) {
  const db = 'dbs/' + COSMOS_DB;
  const coll = await todoCollection(collection);
  await ensure('users', db, userID, { id: userID });
  const perm = await ensure('permissions', `${db}/users/${userID}`, collection + 'PK',
    { id: collection + 'PK', permissionMode: 'All', resource: coll._self });
  return { Token: perm._token, UserID: userID, // Expires: seconds since 2018-01-01, as PermissionToken
    Expires: Math.round((Date.now() - Date.UTC(2018, 0, 1)) / 1000) + TOKEN_LIFETIME_S };
}

// ---- todo collections, made as 012 CosmosDBAccessProvider.CreateTodoCollection makes them: the
// indexing policy, stored procedures, pre-trigger and UDF are the files embedded in 011 ----
const RESOURCES = path.join(__dirname, '..', '..', '011_CosmosDBResources', 'src', 'Resources');
const resources = (kind) => fs.readdirSync(path.join(RESOURCES, kind)).map((f) => // id as StaticResource.Name
  ({ id: f.split('.').slice(-2)[0], body: fs.readFileSync(path.join(RESOURCES, kind, f), 'utf8') }));
const made = (r, what) => { if (r.status >= 300) throw new Error(`Cosmos DB ${what}: ${r.status} ${JSON.stringify(r.body)}`); return r; };
const collections = new Map(); // name -> the collection, made once
function todoCollection(name) {
  if (!collections.has(name)) collections.set(name, makeCollection(name).catch((e) => { collections.delete(name); throw e; }));
  return collections.get(name);
}
async function makeCollection(name) {
  const db = 'dbs/' + COSMOS_DB;
  const link = `${db}/colls/${name}`;
  await ensure('dbs', '', COSMOS_DB, { id: COSMOS_DB });
  const found = await cosmos('GET', 'colls', link, link);
  if (found.status !== 404) return made(found, name).body; // an existing collection keeps what it has
  const coll = made(await cosmos('POST', 'colls', db, db + '/colls', { id: name, partitionKey: { paths: [PK_PATH], kind: 'Hash' },
    indexingPolicy: JSON.parse(fs.readFileSync(path.join(RESOURCES, 'indexing_policy.json'), 'utf8')) }), name).body;
  for (const sp of resources('sp')) {
    made(await cosmos('POST', 'sprocs', link, link + '/sprocs', { id: sp.id, body: '/**** SP CREATED BY TODO.SERVICE  ****/\n' + sp.body }), sp.id);
  }
  for (const tr of resources('trigger')) {
    made(await cosmos('POST', 'triggers', link, link + '/triggers', { ...tr, triggerType: 'Pre', triggerOperation: 'All' }), tr.id);
  }
  for (const udf of resources('udf')) made(await cosmos('POST', 'udfs', link, link + '/udfs', udf), udf.id);
  return coll;
}

// ---- the service's records in service.data, shaped as 001 ServiceDB stores 003's objects ----
const TYPE_PREFIX = 'pelnevio.todoService.';
async function queryDocs(collection, query, parameters) {
  const link = `dbs/${COSMOS_DB}/colls/${collection}`;
  return made(await cosmos('POST', 'docs', link, link + '/docs', { query, parameters }, { 'content-type': 'application/query+json',
    'x-ms-documentdb-isquery': 'true', 'x-ms-documentdb-query-enablecrosspartition': 'true' }), query).body.Documents;
}
function storeRecord(type, record) {
  const link = `dbs/${COSMOS_DB}/colls/${SERVICE_COLLECTION}`;
  const id = record.ObjectID;
  const doc = { id: crypto.randomUUID(), _DAT: record, _INF: { PartitionKey: id, DocumentID: id, DefinitionID: TYPE_PREFIX + type,
    Classes: [], DocumentStatus: 1, ProjectID: record.ParentID, Version: '1.0', Stamp: { UserID: '', ClientID: 'todo.service', AccessPoint: '' } } };
  return cosmos('POST', 'docs', link, link + '/docs', doc, { 'x-ms-documentdb-partitionkey': JSON.stringify([id]),
    'x-ms-documentdb-pre-trigger-include': 'setPreviousDocumentsToOutdated' }).then((r) => made(r, type));
}
// the service collection with data.json's users, projects, access points and resource packages,
// where no current version is stored yet
async function storeStartingData() {
  await todoCollection(SERVICE_COLLECTION);
  for (const [type, records] of [['FrameworkUser', data.users], ['ProjectHeader', data.projects],
    ['ProjectAccessPoint', data.accessPoints], ['ProjectResources', data.resourcePackages]]) {
    for (const r of records) {
      const stored = await queryDocs(SERVICE_COLLECTION, 'SELECT VALUE c.id FROM c WHERE c._INF.DocumentID = @id AND c._INF.DocumentStatus = 1',
        [{ name: '@id', value: r.ObjectID }]);
      if (!stored.length) await storeRecord(type, r);
    }
  }
}

// ---- the service's requests ----
const routes = {
  'info/servicestatus': () => ({ ServiceVersion: data.service.serviceVersion, ServiceStatus: setting('status') }),
  'info/time': () => ({ ServerTimeZone: data.service.timeZone }),
  'login/handshake': async (q) => {
    const u = await currentUser('LOWER(c._DAT.UserEmail)', String(q.Email || '').toLowerCase());
    if (!u) return { LoginAttemptResult: 0 };
    if (!accessInfo(u).some((a) => a.AccessPoints.length)) return { LoginAttemptResult: 1, UserID: u.ObjectID };
    return { LoginAttemptResult: 2, UserSalt: u.Salt, UserID: u.ObjectID };
  },
  'login/login': async (q) => { // PasswordMatchResults: Wrong 0, Correct 3, UnknownUser 4
    const u = await findUser(q.UserID);
    if (!u) return { AuthorizationResult: 4 };
    const ok = q.ReLogin ? Date.now() - (sessions.get(u.ObjectID) || 0) < TOKEN_LIFETIME_S * 1000
      : passwordMatches(u, q.LoginToken);
    if (!ok) return { AuthorizationResult: 0 };
    sessions.set(u.ObjectID, Date.now());
    return { AuthorizationResult: 3, UserInfo: u, AccessInfo: accessInfo(u) };
  },
  'project/info': (q) => {
    const p = data.projects.find((x) => x.OrderNumber === q.OrderID);
    const a = p && data.accessPoints.find((x) => x.ParentID === p.ObjectID && x.AccessPointURI === q.AccessPointID);
    if (!a) throw new HttpError(404, `No access point ${q.AccessPointID} in project ${q.OrderID}`);
    return { Project: p, AccessPoint: a };
  },
  'login/authorize': authorize,
  'login/reauthorize': authorize,
};
async function authorize(q) { // AuthorizationResults: UserNotFound 0, UserIsAuthorized 1, UserIsNotAuthorized 2
  const u = await findUser(q.UserID);
  if (!u) return { AuthorizationResult: 0 };
  const ap = data.accessPoints.find((a) => a.ObjectID === q.AccessPointID);
  const project = ap && projectsOf(u).find((p) => p.ObjectID === ap.ParentID);
  if (!passwordMatches(u, q.LoginToken) || !project || project.DataCollectionName !== q.CollectionName) {
    return { AuthorizationResult: 2 };
  }
  sessions.set(u.ObjectID, Date.now());
  return { AuthorizationResult: 1, NewSalt: crypto.randomUUID(), KeyChain: {
    ServiceToken: await permissionToken(u.ObjectID, SERVICE_COLLECTION),
    DataToken: await permissionToken(u.ObjectID, q.CollectionName) } };
}

// ---- identity server (discovery and client-credentials token) for 011 ----
const { publicKey, privateKey } = crypto.generateKeyPairSync('rsa', { modulusLength: 2048 });
const KID = crypto.createHash('sha256').update(publicKey.export({ type: 'spki', format: 'der' })).digest('hex').slice(0, 16);
const b64u = (x) => Buffer.from(typeof x === 'string' ? x : JSON.stringify(x)).toString('base64url');
function identity(req, res, sub, body, authority) {
  if (sub === '.well-known/openid-configuration') {
    return send(res, 200, { issuer: authority, jwks_uri: authority + '/.well-known/openid-configuration/jwks',
      token_endpoint: authority + '/connect/token', grant_types_supported: ['client_credentials'],
      scopes_supported: [...new Set(data.clients.flatMap((c) => c.AllowedScopes))],
      token_endpoint_auth_methods_supported: ['client_secret_basic', 'client_secret_post'] });
  }
  if (sub === '.well-known/openid-configuration/jwks') {
    return send(res, 200, { keys: [{ ...publicKey.export({ format: 'jwk' }), kid: KID, use: 'sig', alg: 'RS256' }] });
  }
  if (sub !== 'connect/token' || req.method !== 'POST') return send(res, 404, { error: 'not_found' });
  const f = Object.fromEntries(new URLSearchParams(body));
  const basic = /^Basic (.+)$/i.exec(req.headers.authorization || '');
  if (basic) {
    const [id, secret] = Buffer.from(basic[1], 'base64').toString().split(':').map(decodeURIComponent);
    Object.assign(f, { client_id: id, client_secret: secret });
  }
  const client = data.clients.find((c) => c.ClientId === f.client_id);
  const sha = crypto.createHash('sha256').update(String(f.client_secret || '')).digest('base64');
  if (!client || client.SecretSha256 !== sha) return send(res, 400, { error: 'invalid_client' });
  if (f.grant_type !== 'client_credentials') return send(res, 400, { error: 'unsupported_grant_type' });
  const scopes = (f.scope || client.AllowedScopes.join(' ')).split(' ').filter(Boolean);
  if (scopes.some((s) => !client.AllowedScopes.includes(s))) return send(res, 400, { error: 'invalid_scope' });
  const iat = Math.floor(Date.now() / 1000);
  const head = b64u({ alg: 'RS256', kid: KID, typ: 'at+jwt' }) + '.' + b64u({ iss: authority, aud: scopes,
    client_id: client.ClientId, scope: scopes, iat, nbf: iat, exp: iat + TOKEN_LIFETIME_S, jti: crypto.randomUUID() });
  const token = head + '.' + crypto.sign('sha256', Buffer.from(head), privateKey).toString('base64url');
  return send(res, 200, { access_token: token, expires_in: TOKEN_LIFETIME_S, token_type: 'Bearer', scope: scopes.join(' ') });
}

// ---- HTTP ----
function send(res, status, obj) {
  const s = JSON.stringify(obj);
  res.writeHead(status, { 'content-type': 'application/json; charset=utf-8', 'content-length': Buffer.byteLength(s) });
  res.end(s);
}
function errorResponse(err, arrival) { // 008 ErrorResponse with its ExceptionInfo chain
  return seal({ ServerException: { Message: err.message, InnerExceptionInfo: null } }, arrival);
}
const server = http.createServer((req, res) => {
  let body = '';
  req.on('data', (d) => (body += d));
  req.on('end', async () => {
    const arrival = new Date().toISOString();
    const url = new URL(req.url, 'http://' + req.headers.host);
    const p = url.pathname.replace(/^\/+|\/+$/g, '');
    try {
      if (p === '_test/mode' && req.method === 'POST') { mode = body ? JSON.parse(body) : {}; return send(res, 200, mode); }
      if (p === 'identity' || p.startsWith('identity/')) {
        return identity(req, res, p.slice(9), body, `http://${req.headers.host}/identity`);
      }
      if (p.startsWith('pwned/range/') && req.method === 'GET') { // k-anonymity range answer
        const prefix = p.slice(12).toUpperCase();
        const lines = data.pwned.filter((x) => x.Sha1.toUpperCase().startsWith(prefix))
          .map((x) => `${x.Sha1.toUpperCase().slice(5)}:${x.Count}`);
        res.writeHead(200, { 'content-type': 'text/plain' });
        return res.end(lines.join('\r\n'));
      }
      const delay = +setting('delayMs') || 0;
      if (delay) await new Promise((r) => setTimeout(r, delay));
      if (p === 'connect/info/status' && req.method === 'GET') {
        const ver = url.searchParams.get('comVer');
        if (ver !== setting('comVer')) {
          return send(res, 200, `Client version ${ver} is not supported; this service speaks ${setting('comVer')}`);
        }
        return send(res, 200, setting('status'));
      }
      const route = routes[p];
      if (!route || req.method !== 'POST') throw new HttpError(404, `No such request: ${req.method} ${p}`);
      let q;
      try { q = JSON.parse(body); } catch (e) { throw new HttpError(400, 'The request is no JSON'); }
      checkToken(q);
      send(res, 200, seal(await route(q), arrival));
    } catch (err) {
      if (!err.status) console.error(err);
      send(res, err.status || 500, errorResponse(err, arrival));
    }
  });
});
storeStartingData().then(() => server.listen(PORT, '127.0.0.1', () => console.log(`todo service stand-in on http://127.0.0.1:${PORT}/`)),
  (err) => { console.error(`The service collection could not be made at ${COSMOS} (the Cosmos DB stand-in starts first):`, err); process.exit(1); });
