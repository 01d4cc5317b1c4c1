// Stand-in for NorleTra Anywhere, the cloud service that the PeltaRix service logs in to, asks for
// its approval and its Cloudant URL, and sends its settings and staff permissions to. One port on
// 127.0.0.1 answers, by the first byte of each connection:
// - HTTPS: the REST calls under /rest/{eid}/ (login first: its session cookie lets in the rest);
// - plain HTTP, as the proxy that http_proxy names: the node server's getServerTime
//   (http://api.vendorportal.example/rest/{eid}/) and, through CONNECT, the station-key service
//   (https://appmanager.example/stationkey, which hands out the Cloudant key pair).
// Its state is the JSON file STATEFILE (written by start.sh): read at every request, written back
// whole after every change, so a test sets use_cloudant, the site's coordinates and the known
// places there, and reads there what the service sent (app_settings, station_key, permissions).
// Usage: node server.js PORT STATEFILE CERTDIR      (CERTDIR holds server.pem and server.key)
'use strict';
const fs = require('fs');
const net = require('net');
const http = require('http');
const https = require('https');
const path = require('path');
const crypto = require('crypto');

const [port, stateFile, certDir] = process.argv.slice(2);
if (!port || !stateFile || !certDir) {
  console.error('usage: node server.js PORT STATEFILE CERTDIR');
  process.exit(2);
}
const proxiedHosts = ['api.vendorportal.example', 'appmanager.example:443'];
const sessions = new Set();

function load() {
  const state = JSON.parse(fs.readFileSync(stateFile, 'utf8'));
  state.permissions = state.permissions || {};
  state.places = state.places || [];
  return state;
}

function save(state) {
  const tmp = `${stateFile}.${process.pid}.tmp`;
  fs.writeFileSync(tmp, JSON.stringify(state, null, 2));
  fs.renameSync(tmp, stateFile);
}

function send(res, status, body, headers) {
  res.writeHead(status, Object.assign({ 'Content-Type': 'application/json' }, headers));
  res.end(JSON.stringify(body));
}

function readBody(req) {
  return new Promise((resolve, reject) => {
    const chunks = [];
    req.on('data', c => chunks.push(c));
    req.on('end', () => resolve(Buffer.concat(chunks).toString()));
    req.on('error', reject);
  });
}

// Metres between two points (haversine), for the address of a latitude and longitude.
function distance(lat1, lon1, lat2, lon2) {
  const rad = Math.PI / 180;
  const a = Math.sin((lat2 - lat1) * rad / 2) ** 2 +
    Math.cos(lat1 * rad) * Math.cos(lat2 * rad) * Math.sin((lon2 - lon1) * rad / 2) ** 2;
  return 2 * 6371000 * Math.asin(Math.sqrt(a));
}

function hasSession(req) {
  const cookies = (req.headers.cookie || '').split(';').map(c => c.trim());
  return cookies.some(c => c.startsWith('ia_session=') && sessions.has(c.slice('ia_session='.length)));
}

// The REST calls of NorleTra Anywhere and of its node server, under /rest/{eid}/.
async function rest(req, res, state, call, query) {
  if (call === 'getServerTime') {
    return send(res, 200, { UTCDateTime: new Date().toISOString() });
  }
  if (call === 'login') {
    if (query.get('un') !== state.username || query.get('pw') !== state.password) {
      return send(res, 401, { success: 0, error: 'Incorrect username or password' });
    }
    const session = crypto.randomBytes(16).toString('hex');
    sessions.add(session);
    return send(res, 200, { success: 1 }, { 'Set-Cookie': `ia_session=${session}; Path=/; HttpOnly` });
  }
  if (!hasSession(req)) {
    return send(res, 401, { success: 0, error: 'Not logged in' });
  }
  switch (call) {
    case 'appUseCloudant':
      return send(res, 200, { use_cloudant: state.use_cloudant });
    case 'getCloudantUrl':
      return send(res, 200, { cloudant_url: state.cloudant_url });
    case 'getCoordinates':
      return send(res, 200, { 0: state.site ? [state.site] : [] });
    case 'setAppSettings':
      state.app_settings = Object.fromEntries(query);
      save(state);
      return send(res, 200, { success: 1 });
    case 'setStationKey':
      state.station_key = { sku: query.get('sku'), skp: query.get('skp') };
      save(state);
      return send(res, 200, { success: 1 });
    case 'getStaffPermissions':
      return send(res, 200, {
        data: Object.keys(state.permissions).map(id => ({ staff_id: id, permissions: state.permissions[id] }))
      });
    case 'setStaffPermissions': {
      let body;
      try {
        body = JSON.parse(await readBody(req));
      } catch (e) {
        return send(res, 400, { success: 0, error: 'Body is not JSON' });
      }
      if (!body.staff_id || typeof body.permissions !== 'object') {
        return send(res, 400, { success: 0, error: 'staff_id and permissions are needed' });
      }
      state.permissions[body.staff_id] = body.permissions;
      save(state);
      return send(res, 200, { success: 1 });
    }
    case 'deleteStaffPermissions': {
      const found = delete state.permissions[query.get('staff_id')];
      save(state);
      return send(res, 200, { success: found ? 1 : 0 });
    }
    case 'getAddressFromLatLong': {
      const lat = Number(query.get('latitude'));
      const lon = Number(query.get('longitude'));
      const near = state.places
        .map(p => ({ address: p.address, metres: distance(lat, lon, p.latitude, p.longitude) }))
        .filter(p => p.metres <= 1000)
        .sort((a, b) => a.metres - b.metres);
      return send(res, 200, { addresses: near.map(p => p.address) });
    }
  }
  return send(res, 404, { success: 0, error: `Unknown call ${call}` });
}

// The station-key service: the Cloudant key pair for a site whose Anywhere login is given.
async function stationKey(req, res, state) {
  let body;
  try {
    body = JSON.parse(await readBody(req));
  } catch (e) {
    return send(res, 400, { error: 'Body is not JSON' });
  }
  if (String(body.siteid) !== String(state.eid) || body.username !== state.username || body.passwd !== state.password) {
    return send(res, 401, { error: 'Unknown site or incorrect username or password' });
  }
  state.site_name = body.sitename;
  save(state);
  return send(res, 200, { apiUsername: state.cloudant_key, apiPassword: state.cloudant_password });
}

function handle(secure) {
  return (req, res) => {
    const url = new URL(req.url, `${secure ? 'https' : 'http'}://${req.headers.host}`);
    // Plain HTTP reaches here only as a proxy, for the node server's fixed host.
    if (!secure && !(req.url.startsWith('http://') && proxiedHosts.includes(url.host))) {
      return send(res, 502, { error: `Not forwarded: ${req.url}` });
    }
    let state;
    try {
      state = load();
    } catch (e) {
      return send(res, 500, { error: `State file: ${e.message}` });
    }
    const parts = url.pathname.split('/').filter(p => p);
    let work;
    if (secure && req.method === 'POST' && url.pathname === '/stationkey') {
      work = stationKey(req, res, state);
    } else if (parts.length === 3 && parts[0] === 'rest' && parts[1] === String(state.eid)) {
      work = rest(req, res, state, parts[2], url.searchParams);
    } else {
      return send(res, 404, { success: 0, error: `Not found: ${url.pathname}` });
    }
    work.catch(e => send(res, 500, { error: e.message }));
  };
}

const tlsOptions = {
  cert: fs.readFileSync(path.join(certDir, 'server.pem')),
  key: fs.readFileSync(path.join(certDir, 'server.key'))
};
const secureServer = https.createServer(tlsOptions, handle(true));
const plainServer = http.createServer(handle(false));

// A proxy tunnel (CONNECT) to the station-key host is answered here, over TLS.
plainServer.on('connect', (req, socket, head) => {
  if (!proxiedHosts.includes(req.url)) {
    return socket.end('HTTP/1.1 502 Bad Gateway\r\n\r\n');
  }
  socket.write('HTTP/1.1 200 Connection Established\r\n\r\n');
  if (head.length) {
    socket.unshift(head);
  }
  secureServer.emit('connection', socket);
});

net.createServer(socket => {
  socket.on('error', () => socket.destroy());
  socket.once('data', first => {
    socket.pause();
    socket.unshift(first);
    (first[0] === 0x16 ? secureServer : plainServer).emit('connection', socket);
    process.nextTick(() => socket.resume());
  });
}).listen(Number(port), '127.0.0.1', () => {
  console.log(`NorleTra Anywhere stand-in listening on 127.0.0.1:${port}`);
});
