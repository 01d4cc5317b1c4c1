// Replacement for Cloudant (the CouchDB HTTP API the PeltaRix service syncs with): npm's
// express-pouchdb, the server inside pouchdb-server 4.2.0, in memory on 127.0.0.1:PORT.
// It lets in only HTTP Basic auth with the one key pair given (a Cloudant API key and its
// password), and mends the one place where pouchdb-server differs from CouchDB on the service's
// own calls: a continuous _changes feed (the service's long poll) kept running after its client
// had gone, with its listener and heartbeat timer.
// Usage: node launcher.js PORT KEY PASSWORD     (setup.sh puts in the service's database)
'use strict';
const express = require('express');
const wrappers = require('pouchdb-wrappers');
const PouchDB = require('pouchdb-core').plugin(require('pouchdb-adapter-memory'));

const [port, key, password] = process.argv.slice(2);
if (!port || !key || !password) {
  console.error('usage: node launcher.js PORT KEY PASSWORD');
  process.exit(2);
}

const pouchApp = require('express-pouchdb')(PouchDB.defaults({ adapter: 'memory' }), {
  mode: 'minimumForPouchDB'
});

// Remembers the response of a feed's request, so the feed can be ended when it closes.
const feedResponse = Symbol('feed response');
pouchApp.dbWrapper.registerWrapper((name, db, next) => {
  wrappers.installWrapperMethods(db, {
    changes(orig, args) {
      const feed = orig();
      const res = args.options && args.options[feedResponse];
      if (res && args.options.live) {
        // express-pouchdb ends the response and stops its heartbeat on the feed's error event.
        res.on('close', () => {
          if (feed.listenerCount('error') > 0) {
            feed.emit('error', new Error('client disconnected'));
          }
          feed.cancel();
        });
      }
      return feed;
    }
  });
  return next();
});

const app = express();

app.use((req, res, next) => {
  const [scheme, encoded] = (req.headers.authorization || '').split(' ');
  if (scheme === 'Basic' && Buffer.from(encoded || '', 'base64').toString() === `${key}:${password}`) {
    return next();
  }
  res.set('WWW-Authenticate', 'Basic realm="Cloudant"').status(401)
    .json({ error: 'unauthorized', reason: 'Name or password is incorrect.' });
});

app.get('/:db/_changes', (req, res, next) => {
  req.query[feedResponse] = res;
  next();
});

app.use(pouchApp);

app.listen(Number(port), '127.0.0.1', () => {
  console.log(`Cloudant replacement listening on http://127.0.0.1:${port}`);
});
